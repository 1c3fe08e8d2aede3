/* Stand-in, not the Windows API: the Windows DLLs that DrameLix calls and the Bluetooth pen,
 * for running the program under Mono on Linux. It holds only the functions the program calls
 * from user32.dll (raw input), kernel32.dll (CreateFileW, CloseHandle), cfgmgr32.dll (device
 * properties) and bthprops.cpl (paired Bluetooth devices), each with the Win32 calling contract
 * the program relies on; the last error goes through errno, which Mono reads.
 * Every answer comes from two text files (their format is in README.md):
 *   STUB_DEVICES  the device table, read afresh at each call;
 *   STUB_INPUT    raw input, followed like tail -f once RegisterRawInputDevices names a window,
 *                 and posted to that window as X ClientMessages that Mono's Windows Forms X11
 *                 driver dispatches like its own PostMessage.
 * Built as one shared library; libuser32.so, libkernel32.so, libcfgmgr32.so and
 * libbthprops.cpl.so link to it, so that all four names share one state. */
#define _GNU_SOURCE
#include <X11/Xlib.h>
#include <dlfcn.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef uint32_t UINT;

#define FAIL(err) (errno = (err), (UINT)-1)
enum { ERROR_FILE_NOT_FOUND = 2, ERROR_INVALID_HANDLE = 6, ERROR_INVALID_PARAMETER = 87,
       ERROR_INSUFFICIENT_BUFFER = 122, ERROR_NO_MORE_ITEMS = 259 };

/* Mono's own configuration maps kernel32.dll to the runtime's process scope ("__Internal") rather
 * than to a library, so CreateFileW and CloseHandle are found only in the global scope: once
 * loaded under any name (the program lists devices through user32 before it opens any path), this
 * library moves itself there. */
__attribute__((constructor)) static void enter_global_scope(void)
{
    Dl_info self;
    if (dladdr((void *)enter_global_scope, &self) && self.dli_fname)
        dlopen(self.dli_fname, RTLD_LAZY | RTLD_NOLOAD | RTLD_GLOBAL);
}

/* ---- text: UTF-8 in the files, UTF-16 for the program ---- */

/* Writes s as UTF-16 into out (at most cap units, NUL included) and returns its length in
 * units; with out NULL it only counts. */
static int to16(const char *s, WCHAR *out, int cap)
{
    const unsigned char *p = (const unsigned char *)s;
    int n = 0;
    while (*p) {
        unsigned c = *p++, more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- && (*p & 0xC0) == 0x80) c = c << 6 | (*p++ & 0x3F);
        if (c >= 0x10000) {
            if (out && n < cap - 1) out[n] = 0xD800 | (c - 0x10000) >> 10;
            n++;
            c = 0xDC00 | (c & 0x3FF);
        }
        if (out && n < cap - 1) out[n] = c;
        n++;
    }
    if (out && cap > 0) out[n < cap ? n : cap - 1] = 0;
    return n;
}

static void to8(const WCHAR *s, char *out, size_t cap)
{
    size_t n = 0;
    for (; s && *s && n + 5 < cap; s++) {
        unsigned c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++s - 0xDC00);
        int more = c < 0x80 ? 0 : c < 0x800 ? 1 : c < 0x10000 ? 2 : 3;
        out[n++] = more ? 0xFF00 >> (more + 1) | c >> (6 * more) : c;
        while (more--) out[n++] = 0x80 | (c >> (6 * more) & 0x3F);
    }
    out[n] = 0;
}

/* ---- the device table ---- */

enum { MOUSE, KEYBOARD, HID, NODE, BT, KINDS, MAX_ENTRIES = 256 };
static const char *const kind_names[KINDS] = { "mouse", "keyboard", "hid", "node", "bt" };
static const int kind_fields[KINDS] = { 4, 4, 4, 2, 3 };

/* One line of the table: mouse/keyboard/hid HANDLE LIVE PATH INSTANCEID, node INSTANCEID
 * PARENTID, bt ADDRESS CONNECTED NAME. Fields are offsets into buf, so an entry can be copied. */
struct ent { int kind; short off[4]; char buf[1024]; };
#define F(e, i) ((e)->buf + (e)->off[i])
#define RAW(e) ((e)->kind <= HID)

/* Next blank-separated field of *p; with rest, the rest of the line. */
static char *token(char **p, int rest)
{
    char *s = *p + strspn(*p, " \t"), *end;
    if (!*s) return NULL;
    if (rest) {
        for (end = s + strlen(s); end[-1] == ' ' || end[-1] == '\t'; end--) ;
    } else {
        end = s + strcspn(s, " \t");
    }
    *p = *end ? end + 1 : end;
    *end = 0;
    return s;
}

/* The table as it is now, in file order; the caller frees it. */
static struct ent *load(int *count)
{
    const char *name = getenv("STUB_DEVICES");
    FILE *f = name ? fopen(name, "r") : NULL;
    struct ent *t = malloc(MAX_ENTRIES * sizeof *t);
    int n = 0;
    while (f && n < MAX_ENTRIES && fgets(t[n].buf, sizeof t[n].buf, f)) {
        struct ent *e = &t[n];
        char *p = e->buf, *field;
        e->buf[strcspn(e->buf, "\r\n")] = 0;
        field = token(&p, 0);
        if (!field || *field == '#') continue;
        for (e->kind = 0; e->kind < KINDS && strcmp(field, kind_names[e->kind]); e->kind++) ;
        if (e->kind == KINDS) continue;
        int i, want = kind_fields[e->kind];
        for (i = 0; i < want && (field = token(&p, i == want - 1)); i++) e->off[i] = field - e->buf;
        if (i == want) n++;
    }
    if (f) fclose(f);
    *count = n;
    return t;
}

/* Copies into out the raw-input device with this interface path (case ignored) or, with path
 * NULL, with this handle. */
static int find_device(const char *path, uintptr_t handle, struct ent *out)
{
    int n, found = 0;
    struct ent *t = load(&n);
    for (int i = 0; i < n && !found; i++)
        if (RAW(&t[i]) && (path ? !strcasecmp(F(&t[i], 2), path) : strtoull(F(&t[i], 0), NULL, 0) == handle))
            *out = t[i], found = 1;
    free(t);
    return found;
}

/* ---- user32: raw input ---- */

typedef struct { uint16_t usUsagePage, usUsage; UINT dwFlags; uintptr_t hwndTarget; } RAWINPUTDEVICE;
typedef struct { uintptr_t hDevice; UINT dwType; } RAWINPUTDEVICELIST;
typedef struct { UINT dwType, dwSize; uintptr_t hDevice, wParam; } RAWINPUTHEADER;
typedef struct {
    RAWINPUTHEADER header;
    struct {
        uint16_t usFlags, pad, usButtonFlags, usButtonData;
        UINT ulRawButtons;
        int32_t lLastX, lLastY;
        UINT ulExtraInformation;
    } mouse;
} RAWINPUT;

enum { RIDEV_REMOVE = 1, RID_INPUT = 0x10000003, RIDI_DEVICENAME = 0x20000007,
       WM_INPUT_DEVICE_CHANGE = 0xFE, WM_INPUT = 0xFF, GIDC_ARRIVAL = 1, GIDC_REMOVAL = 2,
       RING = 1024 };

/* Packets already posted, found again by GetRawInputData through their number (the lParam).
 * Mono's Windows Forms keeps posted messages in a queue of ten that loses their order when it
 * grows while wrapped around, so after posting a packet the reader waits (a second at most) until
 * the program has fetched it. */
static pthread_mutex_t ring_lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t fetched = PTHREAD_COND_INITIALIZER;
static RAWINPUT ring[RING];
static UINT ring_number[RING], last_number, last_fetched;

static pthread_t reader;
static volatile int reading;
static uintptr_t target;

/* Posts one line of STUB_INPUT to the target window as the message it stands for. */
static void deliver(Display *dpy, Atom post, const char *line)
{
    unsigned long long handle;
    int flags, dx, dy;
    long msg, wparam, lparam;
    if (sscanf(line, "input %llu %i %d %d", &handle, &flags, &dx, &dy) == 4) {
        pthread_mutex_lock(&ring_lock);
        UINT number = ++last_number;
        RAWINPUT *r = &ring[number % RING];
        memset(r, 0, sizeof *r);
        r->header.dwSize = sizeof *r;
        r->header.hDevice = handle;
        r->mouse.usButtonFlags = flags;
        r->mouse.lLastX = dx;
        r->mouse.lLastY = dy;
        ring_number[number % RING] = number;
        pthread_mutex_unlock(&ring_lock);
        msg = WM_INPUT, wparam = 0, lparam = number;
    } else if (sscanf(line, "arrival %llu", &handle) == 1) {
        msg = WM_INPUT_DEVICE_CHANGE, wparam = GIDC_ARRIVAL, lparam = handle;
    } else if (sscanf(line, "removal %llu", &handle) == 1) {
        msg = WM_INPUT_DEVICE_CHANGE, wparam = GIDC_REMOVAL, lparam = handle;
    } else {
        return;
    }
    XEvent ev;
    memset(&ev, 0, sizeof ev);
    ev.xclient.type = ClientMessage;
    ev.xclient.window = target;
    ev.xclient.message_type = post;
    ev.xclient.format = 32;
    ev.xclient.data.l[0] = target;
    ev.xclient.data.l[1] = msg;
    ev.xclient.data.l[2] = wparam;
    ev.xclient.data.l[3] = lparam;
    XSendEvent(dpy, target, False, 0, &ev);
    XFlush(dpy);
    if (msg != WM_INPUT) return;
    struct timespec until;
    clock_gettime(CLOCK_REALTIME, &until);
    until.tv_sec++;
    pthread_mutex_lock(&ring_lock);
    while (reading && last_fetched < lparam && !pthread_cond_timedwait(&fetched, &ring_lock, &until)) ;
    pthread_mutex_unlock(&ring_lock);
}

/* Follows the input file from its start, line by line, until RIDEV_REMOVE. */
static void *follow(void *file)
{
    FILE *in = file;
    Display *dpy = XOpenDisplay(NULL);
    Atom post = dpy ? XInternAtom(dpy, "_SWF_PostMessageAtom", False) : 0;
    char line[256];
    size_t len = 0;
    if (!dpy) fprintf(stderr, "stub: no X display, raw input is not delivered\n");
    while (dpy && reading) {
        int c = fgetc(in);
        if (c == EOF) {
            clearerr(in);
            usleep(20000);
        } else if (c != '\n') {
            if (len < sizeof line - 1) line[len++] = c;
        } else {
            line[len] = 0;
            len = 0;
            deliver(dpy, post, line);
        }
    }
    if (dpy) XCloseDisplay(dpy);
    fclose(in);
    return NULL;
}

int RegisterRawInputDevices(const RAWINPUTDEVICE *rid, UINT count, UINT size)
{
    if (!rid || count == 0 || size != sizeof *rid) return errno = ERROR_INVALID_PARAMETER, 0;
    for (UINT i = 0; i < count; i++) {
        if (rid[i].dwFlags & RIDEV_REMOVE) {
            if (rid[i].hwndTarget) return errno = ERROR_INVALID_PARAMETER, 0;
            if (reading) {
                pthread_mutex_lock(&ring_lock);
                reading = 0;
                pthread_cond_broadcast(&fetched);
                pthread_mutex_unlock(&ring_lock);
                pthread_join(reader, NULL);
            }
            fprintf(stderr, "stub: raw input unregistered (RIDEV_REMOVE)\n");
            continue;
        }
        const char *name = getenv("STUB_INPUT");
        FILE *in = name ? fopen(name, "r") : NULL;
        if (!in) return errno = ERROR_FILE_NOT_FOUND, 0;
        target = rid[i].hwndTarget;
        if (reading) {
            fclose(in);
            continue;
        }
        reading = 1;
        pthread_create(&reader, NULL, follow, in);
    }
    return 1;
}

UINT GetRawInputData(uintptr_t number, UINT command, void *data, UINT *size, UINT header_size)
{
    RAWINPUT packet;
    if (command != RID_INPUT || header_size != sizeof(RAWINPUTHEADER) || !size)
        return FAIL(ERROR_INVALID_PARAMETER);
    pthread_mutex_lock(&ring_lock);
    int known = number && ring_number[number % RING] == number;
    packet = ring[number % RING];
    if (known && number > last_fetched) last_fetched = number;
    pthread_cond_broadcast(&fetched);
    pthread_mutex_unlock(&ring_lock);
    if (!known) return FAIL(ERROR_INVALID_HANDLE);
    if (!data) return *size = sizeof packet, 0;
    if (*size < sizeof packet) return FAIL(ERROR_INSUFFICIENT_BUFFER);
    memcpy(data, &packet, sizeof packet);
    return sizeof packet;
}

UINT GetRawInputDeviceList(RAWINPUTDEVICELIST *list, UINT *count, UINT size)
{
    int n;
    UINT found = 0;
    if (!count || size != sizeof *list) return FAIL(ERROR_INVALID_PARAMETER);
    struct ent *t = load(&n);
    for (int i = 0; i < n; i++) {
        if (!RAW(&t[i])) continue;
        if (list && found < *count) {
            list[found].hDevice = strtoull(F(&t[i], 0), NULL, 0);
            list[found].dwType = t[i].kind;
        }
        found++;
    }
    free(t);
    if (!list) return *count = found, 0;
    if (found > *count) return *count = found, FAIL(ERROR_INSUFFICIENT_BUFFER);
    return found;
}

/* RIDI_DEVICENAME: the interface path, sizes counted in characters with the NUL. */
UINT GetRawInputDeviceInfoW(uintptr_t device, UINT command, WCHAR *data, UINT *size)
{
    struct ent e;
    if (command != RIDI_DEVICENAME || !size) return FAIL(ERROR_INVALID_PARAMETER);
    if (!find_device(NULL, device, &e)) return FAIL(ERROR_INVALID_HANDLE);
    UINT need = to16(F(&e, 2), NULL, 0) + 1;
    if (!data) return *size = need, 0;
    if (*size < need) return *size = need, FAIL(ERROR_INSUFFICIENT_BUFFER);
    to16(F(&e, 2), data, need);
    return need;
}

/* ---- kernel32: opening an interface path ---- */

static uintptr_t last_file;

/* The program declares it with VB's Declare, whose ByVal strings Mono passes as UTF-8 whatever
 * the declared character set, so the path comes here as UTF-8. */
uintptr_t CreateFileW(const char *path, UINT access, UINT share, void *security, UINT disposition,
                      UINT flags, void *template_file)
{
    struct ent e;
    if (!find_device(path, 0, &e) || strcmp(F(&e, 1), "1")) return errno = ERROR_FILE_NOT_FOUND, (uintptr_t)-1;
    return __sync_add_and_fetch(&last_file, 4);
}

int CloseHandle(uintptr_t handle)
{
    return handle && handle != (uintptr_t)-1 ? 1 : (errno = ERROR_INVALID_HANDLE, 0);
}

/* ---- cfgmgr32: device instance ids and parents ---- */

typedef struct { uint32_t data1; uint16_t data2, data3; uint8_t data4[8]; UINT pid; } DEVPROPKEY;
static const DEVPROPKEY instance_id_key =
    { 0x78c34fc8, 0x104a, 0x4aca, { 0x9e, 0xa4, 0x52, 0x4d, 0x52, 0x99, 0x6e, 0x57 }, 256 };
static const DEVPROPKEY parent_key =
    { 0x4340a6c5, 0x93fa, 0x4706, { 0x97, 0x2c, 0x7b, 0x64, 0x80, 0x08, 0xa5, 0xa7 }, 8 };

enum { CR_SUCCESS = 0, CR_INVALID_DEVNODE = 5, CR_NO_SUCH_DEVNODE = 0x0D, CR_BUFFER_SMALL = 0x1A,
       CR_NO_SUCH_VALUE = 0x25, CR_NO_SUCH_DEVICE_INTERFACE = 0x37, DEVPROP_TYPE_STRING = 0x12 };

/* A string property: its type and size first, then the value when the buffer is large enough. */
static int string_property(const char *value, UINT *type, uint8_t *buf, UINT *size)
{
    UINT need = (to16(value, NULL, 0) + 1) * sizeof(WCHAR);
    if (!strcmp(value, "-")) return CR_NO_SUCH_VALUE;
    *type = DEVPROP_TYPE_STRING;
    if (!buf || *size < need) return *size = need, CR_BUFFER_SMALL;
    to16(value, (WCHAR *)buf, need / sizeof(WCHAR));
    *size = need;
    return CR_SUCCESS;
}

int CM_Get_Device_Interface_PropertyW(const WCHAR *path, const DEVPROPKEY *key, UINT *type,
                                      uint8_t *buf, UINT *size, UINT flags)
{
    char key8[1024];
    struct ent e;
    to8(path, key8, sizeof key8);
    if (!find_device(key8, 0, &e)) return CR_NO_SUCH_DEVICE_INTERFACE;
    if (memcmp(key, &instance_id_key, sizeof *key)) return CR_NO_SUCH_VALUE;
    return string_property(F(&e, 3), type, buf, size);
}

/* A node's DEVINST is its place among the table's node lines, from 1. Copies into out the node
 * with this instance id (case ignored) or, with id NULL, with this DEVINST, and returns its
 * DEVINST, or 0 when there is none. */
static UINT find_node(const char *id, UINT devinst, struct ent *out)
{
    int n;
    UINT node = 0, found = 0;
    struct ent *t = load(&n);
    for (int i = 0; i < n && !found; i++) {
        if (t[i].kind != NODE) continue;
        node++;
        if (id ? !strcasecmp(F(&t[i], 0), id) : node == devinst) *out = t[i], found = node;
    }
    free(t);
    return found;
}

int CM_Locate_DevNodeW(UINT *devinst, const WCHAR *id, UINT flags)
{
    char key[1024];
    struct ent e;
    to8(id, key, sizeof key);
    UINT node = find_node(key, 0, &e);
    if (!node) return CR_NO_SUCH_DEVNODE;
    *devinst = node;
    return CR_SUCCESS;
}

int CM_Get_DevNode_PropertyW(UINT devinst, const DEVPROPKEY *key, UINT *type, uint8_t *buf,
                             UINT *size, UINT flags)
{
    struct ent e;
    if (!find_node(NULL, devinst, &e)) return CR_INVALID_DEVNODE;
    if (memcmp(key, &parent_key, sizeof *key)) return CR_NO_SUCH_VALUE;
    return string_property(F(&e, 1), type, buf, size);
}

/* ---- bthprops.cpl: paired Bluetooth devices ---- */

typedef struct {
    UINT dwSize;
    int fReturnAuthenticated, fReturnRemembered, fReturnUnknown, fReturnConnected, fIssueInquiry;
    uint8_t cTimeoutMultiplier;
    void *hRadio;
} BLUETOOTH_DEVICE_SEARCH_PARAMS;
typedef struct { uint16_t wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds; } SYSTEMTIME;
typedef struct {
    UINT dwSize;
    uint64_t Address;
    UINT ulClassofDevice;
    int fConnected, fRemembered, fAuthenticated;
    SYSTEMTIME stLastSeen, stLastUsed;
    WCHAR szName[248];
} BLUETOOTH_DEVICE_INFO;

/* A search: the table as it was at BluetoothFindFirstDevice, and the next line to look at. */
struct search { struct ent *table; int count, next, paired, connected; };

static int next_device(struct search *s, BLUETOOTH_DEVICE_INFO *info)
{
    if (!info || info->dwSize != sizeof *info) return errno = ERROR_INVALID_PARAMETER, 0;
    while (s->next < s->count) {
        struct ent *e = &s->table[s->next++];
        int connected = !strcmp(F(e, 1), "1");
        /* Every device in the table is paired: authenticated and remembered. */
        if (e->kind != BT || !(s->paired || (s->connected && connected))) continue;
        memset(info, 0, sizeof *info);
        info->dwSize = sizeof *info;
        info->Address = strtoull(F(e, 0), NULL, 16);
        info->fConnected = connected;
        info->fRemembered = info->fAuthenticated = 1;
        to16(F(e, 2), info->szName, 248);
        return 1;
    }
    return errno = ERROR_NO_MORE_ITEMS, 0;
}

int BluetoothFindDeviceClose(void *find)
{
    struct search *s = find;
    if (!s) return errno = ERROR_INVALID_HANDLE, 0;
    free(s->table);
    free(s);
    return 1;
}

void *BluetoothFindFirstDevice(const BLUETOOTH_DEVICE_SEARCH_PARAMS *params, BLUETOOTH_DEVICE_INFO *info)
{
    if (!params || params->dwSize != sizeof *params) return errno = ERROR_INVALID_PARAMETER, NULL;
    struct search *s = calloc(1, sizeof *s);
    s->table = load(&s->count);
    s->paired = params->fReturnAuthenticated || params->fReturnRemembered;
    s->connected = params->fReturnConnected;
    if (next_device(s, info)) return s;
    int error = errno;
    BluetoothFindDeviceClose(s);
    errno = error;
    return NULL;
}

int BluetoothFindNextDevice(void *find, BLUETOOTH_DEVICE_INFO *info)
{
    return find ? next_device(find, info) : (errno = ERROR_INVALID_HANDLE, 0);
}
