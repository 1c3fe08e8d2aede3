# make: builds the native stand-in (stubs/) and the program; make test: also runs the tests.
STUB_LINKS = stubs/libuser32.so stubs/libkernel32.so stubs/libcfgmgr32.so stubs/libbthprops.cpl.so

all: $(STUB_LINKS)
	dotnet build src

stubs/libwinstub.so: stubs/winstub.c
	gcc -shared -fPIC -O2 -Wall -o $@ $< -lX11 -lpthread

$(STUB_LINKS): stubs/libwinstub.so
	ln -sf libwinstub.so $@

test: $(STUB_LINKS)
	LD_LIBRARY_PATH=$(CURDIR)/stubs xvfb-run -a dotnet test tests

.PHONY: all test
