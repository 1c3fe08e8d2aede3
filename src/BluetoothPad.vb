Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Receives pen strokes from a Bluetooth mouse/trackpad through the Win32 Raw Input API.
''' 
''' This class:
'''   - registers a window to receive WM_INPUT (usage page 0x01 / usage 0x02 = mouse),
'''     also while the window is in the background
'''   - learns the pen: the first Bluetooth-named mouse that moves enough while its
'''     left button is down is locked by its device key, and other mice are ignored
'''   - tracks the locked device's left-button press/release and reports per-packet
'''     (dx, dy) deltas as strokes
'''   - distinguishes pen PRESENCE from pen CONTACT. Presence = the locked device is
'''     connected (raw input, device-change notifications, polling). Contact = left
'''     mouse button down.
''' </summary>
Public Class BluetoothPad
    Public Event PenDown()
    Public Event PenMove(dx As Integer, dy As Integer)
    Public Event PenUp()
    ''' <summary>Fired when learning locks onto a device, giving its device key.</summary>
    Public Event DeviceLocked(deviceName As String)
    ''' <summary>Fired when the locked device becomes present. Fires once per presence
    ''' transition (not per packet).</summary>
    Public Event DeviceArrived(deviceName As String)
    ''' <summary>Fired when the locked device is no longer present. Fires once per
    ''' presence transition.</summary>
    Public Event DeviceRemoved(deviceName As String)

    Public Const WM_INPUT As Integer = &HFF
    ''' <summary>WM_INPUT_DEVICE_CHANGE: a registered device arrived or was removed.</summary>
    Public Const WM_INPUT_DEVICE_CHANGE As Integer = &HFE
    Private Const RIDEV_DEVNOTIFY As UInteger = &H2000
    Private Const GIDC_ARRIVAL As Integer = 1
    Private Const GIDC_REMOVAL As Integer = 2

    ''' <summary>Substrings (upper case) of a device name that mark it as a Bluetooth
    ''' HID device.</summary>
    Public Shared BluetoothNameMarkers As String() = {"BTHENUM", "00001124"}

#Region "Win32 declarations"

    Private Const RID_INPUT As UInteger = &H10000003
    Private Const RIDI_DEVICENAME As UInteger = &H20000007

    Private Const RIM_TYPEMOUSE As UInteger = 0
    Private Const RIDEV_INPUTSINK As UInteger = &H100
    Private Const RIDEV_REMOVE As UInteger = &H1
    Private Const HID_USAGE_PAGE_GENERIC As UShort = &H1
    Private Const HID_USAGE_GENERIC_MOUSE As UShort = &H2
    Private Const RI_MOUSE_LEFT_BUTTON_DOWN As UShort = &H1
    Private Const RI_MOUSE_LEFT_BUTTON_UP As UShort = &H2

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RAWINPUTDEVICE
        Public usUsagePage As UShort
        Public usUsage As UShort
        Public dwFlags As UInteger
        Public hwndTarget As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RAWINPUTHEADER
        Public dwType As UInteger
        Public dwSize As UInteger
        ''' <summary>
        ''' hDevice and wParam are pointer-sized, so the header is 16 bytes in a 32-bit process and
        ''' 24 in a 64-bit one. RAWMOUSE starts right after it, and headerSize below must come from
        ''' Marshal.SizeOf for that reason.
        ''' </summary>
        Public hDevice As IntPtr
        Public wParam As IntPtr
    End Structure

    <StructLayout(LayoutKind.Explicit)>
    Private Structure RAWMOUSE
        ''' <summary>
        ''' Explicit offsets mirror the native union. usFlags is 2 bytes at offset 0 and is followed
        ''' by 2 bytes of padding. ulButtons overlays usButtonFlags (low word) and usButtonData
        ''' (high word). The whole struct is 24 bytes.
        ''' </summary>
        <FieldOffset(0)> Public usFlags As UShort
        <FieldOffset(4)> Public ulButtons As UInteger
        <FieldOffset(4)> Public usButtonFlags As UShort
        <FieldOffset(6)> Public usButtonData As UShort
        <FieldOffset(8)> Public ulRawButtons As UInteger
        <FieldOffset(12)> Public lLastX As Integer
        <FieldOffset(16)> Public lLastY As Integer
        <FieldOffset(20)> Public ulExtraInformation As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RAWINPUT
        Public header As RAWINPUTHEADER
        Public mouse As RAWMOUSE
    End Structure

    Private Declare Function RegisterRawInputDevices Lib "user32.dll" (pRawInputDevices() As RAWINPUTDEVICE, uiNumDevices As UInteger, cbSize As UInteger) As Boolean
    Private Declare Function GetRawInputData Lib "user32.dll" (hRawInput As IntPtr, uiCommand As UInteger, pData As IntPtr, ByRef pcbSize As UInteger, cbSizeHeader As UInteger) As UInteger
    Private Declare Function GetRawInputDeviceList Lib "user32.dll" (pRawInputDeviceList As IntPtr, ByRef puiNumDevices As UInteger, cbSize As UInteger) As UInteger
    Private Declare Unicode Function GetRawInputDeviceInfoSize Lib "user32.dll" Alias "GetRawInputDeviceInfoW" (hDevice As IntPtr, uiCommand As UInteger, pData As IntPtr, ByRef pcbSize As UInteger) As UInteger
    Private Declare Unicode Function GetRawInputDeviceInfoName Lib "user32.dll" Alias "GetRawInputDeviceInfoW" (hDevice As IntPtr, uiCommand As UInteger, pData As System.Text.StringBuilder, ByRef pcbSize As UInteger) As UInteger

    Public Sub New()
        LastInfo = ""
    End Sub

    Private _registered As Boolean = False
    Private _hwnd As IntPtr = IntPtr.Zero
    Private _leftDown As Boolean = False
    Private _activeDevice As IntPtr = IntPtr.Zero

    ' Learning state: while no device is locked, a left-button press on a
    ' Bluetooth-named device arms learning, and the device is locked once
    ' LearnMinMoves movement packets have arrived from the SAME raw-input handle
    ' while the button is down. Non-Bluetooth traffic is ignored until then.
    ' After lock, detection is name-based.
    Private _learnDevice As IntPtr = IntPtr.Zero
    Private _learnMoves As Integer = 0
    Private _learnDown As Boolean = False
    ''' <summary>
    ''' Read at every learning packet. Values of 1 or less lock on the first moving packet while
    ''' learning is armed.
    ''' </summary>
    Public LearnMinMoves As Integer = 5

    Private _lockedDeviceName As String = ""
    Private ReadOnly _nameCache As New Dictionary(Of IntPtr, String)
    Private _lockedHandle As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' -1 means not yet reported, so the first ReportPresence call always raises an event, whether
    ''' True or False.
    ''' </summary>
    Private _presentReported As Integer = -1

    Public Property LockedDeviceName As String
        Get
            Return _lockedDeviceName
        End Get
        Set(value As String)
            ' The setter runs through DeviceKey, so a full device path and an already-built key
            ' store the same value. Nothing is stored as "", which leaves the pad unlocked.
            _lockedDeviceName = DeviceKey(If(value, ""))
        End Set
    End Property

    Public ReadOnly Property IsLocked As Boolean
        Get
            Return _lockedDeviceName <> ""
        End Get
    End Property

    Public Property LastInfo As String


#End Region

    ''' <param name="hwnd">A window handle that will receive WM_INPUT messages
    ''' (typically the owning form's Handle).</param>
    Public Function Start(hwnd As IntPtr) As Boolean
        ' A second Start is a no-op and keeps the first window handle.
        If _registered Then Return True
        _hwnd = hwnd
        _leftDown = False
        _activeDevice = IntPtr.Zero
        ' Handles cached from an earlier session may now belong to other devices.
        _nameCache.Clear()

        Dim rid(0) As RAWINPUTDEVICE
        rid(0).usUsagePage = HID_USAGE_PAGE_GENERIC
        rid(0).usUsage = HID_USAGE_GENERIC_MOUSE
        ' INPUTSINK delivers input while the window is not in the foreground. DEVNOTIFY requests
        ' WM_INPUT_DEVICE_CHANGE messages.
        rid(0).dwFlags = RIDEV_INPUTSINK Or RIDEV_DEVNOTIFY
        rid(0).hwndTarget = hwnd

        Dim ok = RegisterRawInputDevices(rid, 1, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
        If Not ok Then
            LastInfo = "RegisterRawInputDevices failed: " & Marshal.GetLastWin32Error().ToString()
        End If
        _registered = ok
        Return ok
    End Function

    Public Sub [Stop]()
        If Not _registered Then Return
        Try
            Dim rid(0) As RAWINPUTDEVICE
            rid(0).usUsagePage = HID_USAGE_PAGE_GENERIC
            rid(0).usUsage = HID_USAGE_GENERIC_MOUSE
            ' A remove request must carry a zero target window.
            rid(0).dwFlags = RIDEV_REMOVE
            rid(0).hwndTarget = IntPtr.Zero
            RegisterRawInputDevices(rid, 1, CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICE))))
        Catch ex As Exception
            LastInfo = "Stop error: " & ex.Message
        Finally
            ' State is reset even if unregistering failed. The locked device key is kept across
            ' Stop and Start.
            _registered = False
            _leftDown = False
            _activeDevice = IntPtr.Zero
        End Try
    End Sub

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _registered
        End Get
    End Property

    ''' <summary>
    ''' Whether any mouse with a Bluetooth-looking device name is present. Also lists
    ''' the mouse devices in LastInfo.
    ''' </summary>
    Public Function IsBluetoothMousePresent() As Boolean
        Try
            Dim devices = GetMouseDeviceNames()
            LastInfo = "Mouse devices: " & String.Join(" | ", devices.ToArray())
            For Each deviceName In devices
                If LooksBluetooth(deviceName) Then Return True
            Next
        Catch ex As Exception
            LastInfo = "IsBluetoothMousePresent error: " & ex.Message
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Pen presence, scoped strictly to the LOCKED device: it is enumerated, its HID
    ''' interface opens, and its Bluetooth link is connected (or, when the link state
    ''' is unknown, it does not look like a Bluetooth device).
    ''' False before anything has been locked.
    ''' </summary>
    Public Function IsLockedDevicePresent() As Boolean
        ' Nothing locked yet - return false.
        If _lockedDeviceName = "" Then Return False
        Try
            For Each deviceName In GetMouseDeviceNames()
                If String.Equals(DeviceKey(deviceName), _lockedDeviceName,
                                 StringComparison.OrdinalIgnoreCase) AndAlso IsDeviceLive(deviceName) Then
                    ' Prefer the real Bluetooth link state; fall back to the name
                    ' heuristic only when it cannot be determined.
                    Dim link As Boolean? = IsLinkConnected(deviceName)
                    ' A known link state decides alone, even though the HID interface opened.
                    If link.HasValue Then Return link.Value
                    ' With an unknown link state, a Bluetooth-named device counts as absent and
                    ' any other device as present.
                    Return Not LooksBluetooth(deviceName)
                End If
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True / False / Nothing (unknown) for the Bluetooth link of a raw-input HID
    ''' interface path: resolves the device's Bluetooth address and looks up the
    ''' connected state of the paired device with that address.
    ''' </summary>
    Public Shared Function IsLinkConnected(interfacePath As String) As Boolean?
        Try
            Dim mac = DeviceAddress(interfacePath)
            ' Address 0 means none was found, and the result is unknown rather than disconnected.
            If mac = 0UL Then Return Nothing
            Return LinkConnectedFor(mac)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Diagnostic text: the interface's device instance id and the Bluetooth address
    ''' resolved for it.
    ''' </summary>
    Public Shared Function LinkDiagnostic(interfacePath As String) As String
        Dim idText As String = ""
        Try : idText = InterfaceInstanceId(interfacePath) : Catch : End Try
        ' The address is printed as 12 hex digits; 000000000000 means none was resolved.
        Return idText & " | " & DeviceAddress(interfacePath).ToString("X12")
    End Function

    ''' <summary>
    ''' The 48-bit Bluetooth address of a raw-input HID interface, read from the
    ''' interface's device instance id or, failing that, from the ids of up to four
    ''' parent device nodes. A path without a recognizable address yields 0.
    ''' </summary>
    Private Shared Function DeviceAddress(interfacePath As String) As ULong
        Try
            Dim id = InterfaceInstanceId(interfacePath)
            ' When the interface has no readable instance id, the interface path itself is
            ' searched for an address.
            If id = "" Then id = interfacePath
            Dim address = AddressFromId(id)
            ' If the id carries no address, walk up the device tree and try the
            ' parent's instance id instead.
            For i = 1 To 4
                ' Walks at most four parent levels. It stops early once an address is found, a
                ' node cannot be located, or a node has no parent.
                If address <> 0 Then Exit For
                Dim devInst As UInteger = 0
                If CM_Locate_DevNode(devInst, id, 0) <> CR_SUCCESS Then Exit For
                Dim parent = DevNodeString(devInst, DEVPKEY_Device_Parent)
                If parent = "" Then Exit For
                id = parent
                address = AddressFromId(id)
            Next
            Return address
        Catch
            Return 0UL
        End Try
    End Function

    Private Shared Function AddressFromId(id As String) As ULong
        Try
            If id = "" Then Return 0UL
            ' 12 hex digits followed by "_C".
            Dim m = Regex.Match(id, "([0-9A-Fa-f]{12})_C")
            ' Otherwise "DEV_" followed by 12 hex digits.
            If Not m.Success Then m = Regex.Match(id, "DEV_([0-9A-Fa-f]{12})")
            If Not m.Success Then Return 0UL
            ' The "_C" form is tried before "DEV_". For example, an id containing 001122334455_C
            ' yields &H001122334455.
            Return Convert.ToUInt64(m.Groups(1).Value, 16)
        Catch
            Return 0UL
        End Try
    End Function

    ''' <summary>
    ''' Enumerates the authenticated, remembered and connected Bluetooth devices and
    ''' finds the one with the given address.
    ''' - True : found; the device info is returned in found.
    ''' - False: no such device.
    ''' - Nothing: the enumeration itself could not run.
    ''' </summary>
    Private Shared Function FindPairedDevice(address As ULong,
                                             ByRef found As BLUETOOTH_DEVICE_INFO) As Boolean?
        Dim params As New BLUETOOTH_DEVICE_SEARCH_PARAMS
        params.dwSize = CUInt(Marshal.SizeOf(GetType(BLUETOOTH_DEVICE_SEARCH_PARAMS)))
        params.fReturnAuthenticated = True
        params.fReturnRemembered = True
        params.fReturnUnknown = False
        params.fReturnConnected = True
        ' No radio inquiry is made, so only devices the system already knows about are listed, and
        ' the call does not wait on the radio.
        params.fIssueInquiry = False
        params.cTimeoutMultiplier = 0
        params.hRadio = IntPtr.Zero
        Dim info As New BLUETOOTH_DEVICE_INFO
        info.dwSize = CUInt(Marshal.SizeOf(GetType(BLUETOOTH_DEVICE_INFO)))
        Dim finder = BluetoothFindFirstDevice(params, info)
        ' Any zero handle from the first call, whatever the cause, is reported as Nothing, and
        ' callers treat that as unknown.
        If finder = IntPtr.Zero Then Return Nothing
        Try
            Do
                If info.Address = address Then
                    found = info
                    Return True
                End If
                ' Each FindNext call needs a fresh struct with dwSize set. Reusing the previous
                ' one would keep the last device's fields.
                info = New BLUETOOTH_DEVICE_INFO
                info.dwSize = CUInt(Marshal.SizeOf(GetType(BLUETOOTH_DEVICE_INFO)))
            Loop While BluetoothFindNextDevice(finder, info)
        Finally
            BluetoothFindDeviceClose(finder)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Connected state of the paired device with the given address. False if no such
    ''' device is paired; Nothing if the lookup could not run.
    ''' </summary>
    Private Shared Function LinkConnectedFor(address As ULong) As Boolean?
        Dim info As New BLUETOOTH_DEVICE_INFO
        Dim found = FindPairedDevice(address, info)
        If Not found.HasValue Then Return Nothing
        If Not found.Value Then Return False
        Return info.fConnected
    End Function

    ''' <summary>
    ''' The paired device's name for a raw-input HID interface path, or "" if it cannot
    ''' be resolved.
    ''' </summary>
    Public Shared Function DeviceFriendlyName(interfacePath As String) As String
        Try
            Dim mac = DeviceAddress(interfacePath)
            If mac = 0UL Then Return ""
            Dim info As New BLUETOOTH_DEVICE_INFO
            Dim found = FindPairedDevice(mac, info)
            If Not found.HasValue OrElse Not found.Value Then Return ""
            Return If(info.szName, "").Trim()
        Catch
            Return ""
        End Try
    End Function

#Region "Device location"

    Private Shared ReadOnly DEVPKEY_Device_InstanceId As New DEVPROPKEY With {
        .fmtid = New Guid("78c34fc8-104a-4aca-9ea4-524d52996e57"), .pid = 256}
    Private Shared ReadOnly DEVPKEY_Device_Parent As New DEVPROPKEY With {
        .fmtid = New Guid("4340a6c5-93fa-4706-972c-7b648008a5a7"), .pid = 8}
    Private Shared ReadOnly DEVPKEY_Device_IsConnected As New DEVPROPKEY With {
        .fmtid = New Guid("83da6326-97a6-4088-9453-a1923f573b29"), .pid = 15}

    Private Const DEVPROP_TYPE_STRING As UInteger = &H12
    Private Const DEVPROP_TYPE_BOOLEAN As UInteger = &H11

    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEVPROPKEY
        Public fmtid As Guid
        Public pid As UInteger
    End Structure

    <DllImport("cfgmgr32.dll", EntryPoint:="CM_Get_Device_Interface_PropertyW", CharSet:=CharSet.Unicode)>
    Private Shared Function CM_Get_Device_Interface_Property(pszDeviceInterface As String, ByRef PropertyKey As DEVPROPKEY, ByRef PropertyType As UInteger, PropertyBuffer As Byte(), ByRef PropertyBufferSize As UInteger, ulFlags As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Read the device instance id of a device interface, returning "" if unknown.
    ''' </summary>
    Private Shared Function InterfaceInstanceId(interfacePath As String) As String
        Try
            Dim propType As UInteger
            Dim cbSize As UInteger = 0
            CM_Get_Device_Interface_Property(interfacePath, DEVPKEY_Device_InstanceId, propType, Nothing, cbSize, 0)
            ' The first call only reports the size and type. The value is accepted only as a
            ' non-empty string property.
            If cbSize = 0 OrElse propType <> DEVPROP_TYPE_STRING Then Return ""
            Dim buf(CInt(cbSize) - 1) As Byte
            If CM_Get_Device_Interface_Property(interfacePath, DEVPKEY_Device_InstanceId, propType, buf, cbSize, 0) <> CR_SUCCESS Then Return ""
            ' The buffer holds UTF-16 text with a trailing NUL, which is trimmed.
            Return System.Text.Encoding.Unicode.GetString(buf).TrimEnd(Chr(0))
        Catch
            Return ""
        End Try
    End Function

    <DllImport("cfgmgr32.dll", EntryPoint:="CM_Locate_DevNodeW", CharSet:=CharSet.Unicode)>
    Private Shared Function CM_Locate_DevNode(ByRef pdnDevInst As UInteger, pDeviceID As String, ulFlags As UInteger) As Integer
    End Function

    <DllImport("cfgmgr32.dll", EntryPoint:="CM_Get_DevNode_PropertyW", CharSet:=CharSet.Unicode)>
    Private Shared Function CM_Get_DevNode_Property(dnDevInst As UInteger, ByRef PropertyKey As DEVPROPKEY, ByRef PropertyType As UInteger, PropertyBuffer As Byte(), ByRef PropertyBufferSize As UInteger, ulFlags As UInteger) As Integer
    End Function

    ''' <summary>Read a string property (such as Parent) for a device node. Empty
    ''' string if unset.</summary>
    Private Shared Function DevNodeString(devInst As UInteger, ByRef key As DEVPROPKEY) As String
        Try
            Dim propType As UInteger
            Dim cbSize As UInteger = 0
            CM_Get_DevNode_Property(devInst, key, propType, Nothing, cbSize, 0)
            If cbSize = 0 OrElse propType <> DEVPROP_TYPE_STRING Then Return ""
            Dim buf(CInt(cbSize) - 1) As Byte
            If CM_Get_DevNode_Property(devInst, key, propType, buf, cbSize, 0) <> CR_SUCCESS Then Return ""
            Return System.Text.Encoding.Unicode.GetString(buf).TrimEnd(Chr(0))
        Catch
            Return ""
        End Try
    End Function

#End Region

#Region "Liveness"

    Private Declare Unicode Function CreateFileW Lib "kernel32.dll" (fileName As String, access As UInteger, shareMode As UInteger, security As IntPtr, disposition As UInteger, flags As UInteger, template As IntPtr) As IntPtr
    Private Declare Function CloseHandle Lib "kernel32.dll" (h As IntPtr) As Boolean
    Private Const FILE_SHARE_READ As UInteger = 1
    Private Const FILE_SHARE_WRITE As UInteger = 2
    Private Const OPEN_EXISTING As UInteger = 3
    Private Shared ReadOnly INVALID_HANDLE As IntPtr = New IntPtr(-1)

    ''' <summary>
    ''' Live-presence test: actually OPEN the HID interface. When the device is gone,
    ''' its interface is removed and the open fails.
    ''' </summary>
    Public Shared Function IsDeviceLive(devicePath As String) As Boolean
        If String.IsNullOrEmpty(devicePath) Then Return False
        Dim h As IntPtr = IntPtr.Zero
        Try
            ' Query access only, shared for read and write - avoids interfering with others.
            h = CreateFileW(devicePath, 0, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero)
            ' The interface is opened with zero access rights and shared read/write. The open only
            ' proves the interface exists, and other users of the device are not blocked.
            If h = INVALID_HANDLE Then Return False
            Return True
        Catch
            Return False
        Finally
            ' The handle is always closed, even when the result was True.
            If h <> IntPtr.Zero AndAlso h <> INVALID_HANDLE Then CloseHandle(h)
        End Try
    End Function

#End Region

#Region "Bluetooth device enumeration"

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure BLUETOOTH_DEVICE_INFO
        Public dwSize As UInteger
        Public Address As ULong
        Public ulClassofDevice As UInteger
        <MarshalAs(UnmanagedType.Bool)> Public fConnected As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fRemembered As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fAuthenticated As Boolean
        Public stLastSeen As BLUETOOTH_SYSTEMTIME
        Public stLastUsed As BLUETOOTH_SYSTEMTIME
        ''' <summary>
        ''' This fixed 248-character buffer is part of the native struct size that dwSize reports.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=248)> Public szName As String
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure BLUETOOTH_SYSTEMTIME
        Public wYear As UShort
        Public wMonth As UShort
        Public wDayOfWeek As UShort
        Public wDay As UShort
        Public wHour As UShort
        Public wMinute As UShort
        Public wSecond As UShort
        Public wMilliseconds As UShort
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Private Structure BLUETOOTH_DEVICE_SEARCH_PARAMS
        Public dwSize As UInteger
        <MarshalAs(UnmanagedType.Bool)> Public fReturnAuthenticated As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fReturnRemembered As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fReturnUnknown As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fReturnConnected As Boolean
        <MarshalAs(UnmanagedType.Bool)> Public fIssueInquiry As Boolean
        Public cTimeoutMultiplier As Byte
        Public hRadio As IntPtr
    End Structure

    <DllImport("bthprops.cpl", SetLastError:=True)>
    Private Shared Function BluetoothFindFirstDevice(ByRef p As BLUETOOTH_DEVICE_SEARCH_PARAMS, ByRef info As BLUETOOTH_DEVICE_INFO) As IntPtr
    End Function

    <DllImport("bthprops.cpl", SetLastError:=True)>
    Private Shared Function BluetoothFindNextDevice(find As IntPtr, ByRef info As BLUETOOTH_DEVICE_INFO) As Boolean
    End Function

    <DllImport("bthprops.cpl", SetLastError:=True)>
    Private Shared Function BluetoothFindDeviceClose(find As IntPtr) As Boolean
    End Function

    Private Const CR_SUCCESS As Integer = 0

#End Region

    ''' <summary>
    ''' Forward a WM_INPUT lParam to the pad.
    ''' </summary>
    Public Sub ProcessInput(lParam As IntPtr)
        Try
            Dim headerSize As UInteger = CUInt(Marshal.SizeOf(GetType(RAWINPUTHEADER)))
            Dim sizeNeeded As UInteger = 0
            ' The first call passes no buffer and only fills sizeNeeded. A non-zero result here
            ' means the lParam could not be read, and the packet is dropped.
            Dim first = GetRawInputData(lParam, RID_INPUT, IntPtr.Zero, sizeNeeded, headerSize)
            If first <> 0 Then
                Return
            End If
            If sizeNeeded = 0 Then Return

            Dim buffer = Marshal.AllocHGlobal(CInt(sizeNeeded))
            Try
                ' The second call returns the number of bytes it copied. Anything other than
                ' sizeNeeded, including the all-ones error value, leaves the buffer unreliable, so
                ' the packet is dropped.
                If GetRawInputData(lParam, RID_INPUT, buffer, sizeNeeded, headerSize) <> sizeNeeded Then
                    Return
                End If

                Dim raw = CType(Marshal.PtrToStructure(buffer, GetType(RAWINPUT)), RAWINPUT)
                If raw.header.dwType <> RIM_TYPEMOUSE Then
                    Return
                End If

                Dim hDev = raw.header.hDevice
                Dim name = DeviceNameFor(hDev)
                Dim flags = raw.mouse.usButtonFlags
                Dim moved = (raw.mouse.lLastX <> 0 OrElse raw.mouse.lLastY <> 0)

                If _lockedDeviceName = "" Then
                    ' NOT LOCKED - learning. Ignore non-Bluetooth traffic outright.
                    If Not LooksBluetooth(name) Then
                        Return
                    End If
                    ' A button-down on a Bluetooth device arms the learn.
                    If (flags And RI_MOUSE_LEFT_BUTTON_DOWN) <> 0 Then
                        ' Every new left-button press on a Bluetooth-named device re-arms
                        ' learning. This resets the count, so the moves must all come from one
                        ' press on one handle.
                        _learnDevice = hDev
                        _learnMoves = 0
                        _learnDown = True
                    End If
                    ' A Bluetooth device is only accepted as THE pen after enough
                    ' real movement from the same handle while armed.
                    If _learnDown AndAlso hDev = _learnDevice AndAlso moved Then
                        ' A packet that carries both the button-down flag and a movement already
                        ' counts as the first move. With LearnMinMoves = 5, the fifth moving
                        ' packet locks the device. Deltas of the first four packets are never
                        ' reported as PenMove.
                        _learnMoves += 1
                        If _learnMoves >= LearnMinMoves Then
                            _lockedDeviceName = DeviceKey(name)
                            RaiseEvent DeviceLocked(_lockedDeviceName)
                            ' The stroke that locked the device is already in progress.
                            _activeDevice = hDev
                            ' PenDown is raised here because the press that armed learning
                            ' happened before the lock. Without it, listeners would get PenMove
                            ' and PenUp with no matching PenDown.
                            _leftDown = True
                            RaiseEvent PenDown()
                            ' Only the delta of the locking packet is reported; the earlier
                            ' learning deltas are lost.
                            RaiseEvent PenMove(raw.mouse.lLastX, raw.mouse.lLastY)
                        End If
                    End If
                    ' Releasing the button on the learn handle disarms learning. The move count is
                    ' kept, but it only matters once a later press resets it.
                    If (flags And RI_MOUSE_LEFT_BUTTON_UP) <> 0 AndAlso hDev = _learnDevice Then
                        _learnDown = False
                    End If
                    Return
                End If

                ' LOCKED. Ignore other senders outright. Any packet from the locked
                ' device marks it present.
                If Not String.Equals(DeviceKey(name), _lockedDeviceName,
                                     StringComparison.OrdinalIgnoreCase) Then Return
                ' The raw-input handle can change while the device key stays the same, so every
                ' packet from the locked device rebinds _lockedHandle.
                _lockedHandle = hDev
                ReportPresence(True)  ' idempotent - event once, on the False->True transition
                If (flags And RI_MOUSE_LEFT_BUTTON_DOWN) <> 0 Then
                    _activeDevice = hDev
                    _leftDown = True
                    RaiseEvent PenDown()
                End If
                ' Moves are reported only from the handle that sent the button-down. A packet with
                ' down, move and up flags together yields PenDown, PenMove, PenUp in that order.
                If _leftDown AndAlso hDev = _activeDevice Then
                    If moved Then
                        RaiseEvent PenMove(raw.mouse.lLastX, raw.mouse.lLastY)
                    End If
                End If

                ' A button-up from a different handle of the same device does not end the stroke.
                If (flags And RI_MOUSE_LEFT_BUTTON_UP) <> 0 AndAlso hDev = _activeDevice Then
                    _leftDown = False
                    _activeDevice = IntPtr.Zero
                    RaiseEvent PenUp()
                End If
            Finally
                Marshal.FreeHGlobal(buffer)
            End Try
        Catch ex As Exception
            LastInfo = "ProcessInput error: " & ex.Message
        End Try
    End Sub

    ''' <summary>Forward a WM_INPUT_DEVICE_CHANGE to the pad. wParam is GIDC_ARRIVAL or
    ''' GIDC_REMOVAL, lParam the raw-input device handle. For the LOCKED pen this reports
    ''' DeviceArrived / DeviceRemoved through ReportPresence(), which fires only on a
    ''' presence transition. On removal the cached name of the handle is dropped, since
    ''' a handle value can be reused by the system.
    ''' </summary>
    Public Sub ProcessDeviceChange(wParam As IntPtr, lParam As IntPtr)
        Try
            Dim change As Integer = wParam.ToInt32()
            Dim hDevice As IntPtr = lParam
            If _lockedDeviceName = "" Then Return
            ' On removal the handle may already be gone. The name lookup then gives "", so present
            ' is False, and removal relies on the handle match or a fresh presence check.
            Dim key = DeviceKey(DeviceNameFor(hDevice))
            Dim present = key <> "" AndAlso String.Equals(key, _lockedDeviceName, StringComparison.OrdinalIgnoreCase)
            If change = GIDC_ARRIVAL Then
                ' Arrival alone is not trusted; the full check (enumerated, openable, link
                ' connected) must also pass.
                If present AndAlso IsLockedDevicePresent() Then ReportPresence(True)
            ElseIf change = GIDC_REMOVAL Then
                ' Removal is reported if the key matches, the handle is the last bound one, or the
                ' locked device can no longer be found. Any one of these is enough.
                If present OrElse hDevice = _lockedHandle OrElse Not IsLockedDevicePresent() Then ReportPresence(False)
                If hDevice = _lockedHandle Then _lockedHandle = IntPtr.Zero
                ' The cache entry is dropped after it was used above, because the system can hand
                ' the same handle value to another device.
                _nameCache.Remove(hDevice)
            End If
        Catch
            ' Never let a change-notification burst take down the form.
        End Try
    End Sub

    ''' <summary>
    ''' Presence poll: is the LOCKED pen live? Call this on a timer.
    ''' </summary>
    Public Sub PollPresence()
        If _lockedDeviceName = "" Then Return
        Try
            ReportPresence(IsLockedDevicePresent())
        Catch
        End Try
    End Sub

    Public Sub SetPresenceBaseline(present As Boolean)
        ' Sets the reported state without raising an event. A following ReportPresence with the
        ' same value stays silent.
        _presentReported = If(present, 1, 0)
    End Sub

    Private Sub ReportPresence(present As Boolean)
        Dim p As Integer = If(present, 1, 0)
        ' Events fire only on a change of state, so repeated polls and packets with the same
        ' presence raise nothing.
        If _presentReported = p Then Return
        _presentReported = p
        If present Then
            RaiseEvent DeviceArrived(_lockedDeviceName)
        Else
            ' The handle is dead; the next packet from the device binds it again.
            _lockedHandle = IntPtr.Zero
            RaiseEvent DeviceRemoved(_lockedDeviceName)
        End If
    End Sub

#Region "Device-name cache"

    Private Function DeviceNameFor(hDevice As IntPtr) As String
        Dim cached As String = Nothing
        If _nameCache.TryGetValue(hDevice, cached) Then
            Return cached
        End If
        Dim name = GetDeviceName(hDevice)
        If name <> "" Then _nameCache(hDevice) = name
        Return name
    End Function

    ''' <summary>Whether a device name looks like a Bluetooth HID device.</summary>
    Private Shared Function LooksBluetooth(deviceName As String) As Boolean
        If String.IsNullOrEmpty(deviceName) Then Return False
        ' The markers are matched against the upper-cased name, so an entry added to
        ' BluetoothNameMarkers must be upper case to ever match.
        Dim upper = deviceName.ToUpperInvariant()
        For Each marker In BluetoothNameMarkers
            If upper.Contains(marker) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Stable per-DEVICE matching key from a raw-input device path such as
    ''' \\?\HID#VID_xxxx&amp;PID_xxxx#instance#{guid}. The third field (the device
    ''' instance) is dropped so the identity survives re-enumeration; the others are
    ''' kept.
    ''' </summary>
    Public Shared Function DeviceKey(path As String) As String
        If String.IsNullOrEmpty(path) Then Return ""
        Dim tokens = path.Split("#"c)
        If tokens.Length >= 4 Then
            ' Keeps the first, second and fourth '#'-separated fields and drops the third and any
            ' beyond the fourth. For example, a#b#c#d becomes a#b#d. A path with fewer than four
            ' fields is returned unchanged.
            Return tokens(0) & "#" & tokens(1) & "#" & tokens(3)
        End If
        Return path
    End Function

    Private Shared Function GetDeviceName(hDevice As IntPtr) As String
        Try
            Dim size As UInteger = 0
            If GetRawInputDeviceInfoSize(hDevice, RIDI_DEVICENAME, IntPtr.Zero, size) <> 0 Then Return ""
            If size = 0 Then Return ""
            ' Over-allocate one char so there is always room for the trailing NUL.
            Dim buf = New System.Text.StringBuilder(CInt(size) + 1)
            ' For RIDI_DEVICENAME, size counts characters, not bytes.
            Dim rc = GetRawInputDeviceInfoName(hDevice, RIDI_DEVICENAME, buf, size)
            ' An all-ones return means the buffer was too small or the call failed, and the name
            ' is treated as unknown.
            If rc = &HFFFFFFFFUI Then Return ""
            Return buf.ToString()
        Catch
            Return ""
        End Try
    End Function

    Public Shared Function GetMouseDeviceNames() As List(Of String)
        Dim names As New List(Of String)
        Dim count As UInteger = 0
        Dim cbSize = CUInt(Marshal.SizeOf(GetType(RAWINPUTDEVICELIST)))
        ' The first call, with no buffer, only reports how many devices there are.
        If GetRawInputDeviceList(IntPtr.Zero, count, cbSize) = &HFFFFFFFFUI Then Return names
        If count = 0 Then Return names
        Dim pList = Marshal.AllocHGlobal(CInt(cbSize * count))
        Try
            Dim n = GetRawInputDeviceList(pList, count, cbSize)
            ' If devices were added between the two calls, the second call fails and an empty list
            ' is returned.
            If n = &HFFFFFFFFUI Then Return names
            For i = 0 To CInt(n) - 1
                ' Entries are read with a stride of cbSize. That stride is 8 or 16 bytes depending
                ' on the process bitness.
                Dim devInfo = CType(Marshal.PtrToStructure(New IntPtr(pList.ToInt64() + i * CLng(cbSize)), GetType(RAWINPUTDEVICELIST)), RAWINPUTDEVICELIST)
                If devInfo.dwType = RIM_TYPEMOUSE Then
                    ' A name that cannot be read is added as "", so the list can hold empty
                    ' entries.
                    names.Add(GetDeviceName(devInfo.hDevice))
                End If
            Next
        Finally
            Marshal.FreeHGlobal(pList)
        End Try
        Return names
    End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure RAWINPUTDEVICELIST
        Public hDevice As IntPtr
        Public dwType As UInteger
    End Structure

#End Region

End Class
