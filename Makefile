# Builds the stand-ins of stubs/, runs the tests or starts the program, all under Mono.
BIN = src/bin/Debug/net48
NUGET_PACKAGES ?= $(HOME)/.nuget/packages
XUNIT = $(NUGET_PACKAGES)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export MONO_IOMAP = all
export LD_LIBRARY_PATH := $(CURDIR)/stubs
export STUB_SERVICES = $(CURDIR)/stubs/services

stubs: stubs/libkernel32.so stubs/libadvapi32.so

stubs/libkernel32.so: stubs/kernel32.c
	gcc -Wall -shared -fPIC -o $@ $<

stubs/libadvapi32.so: stubs/advapi32.c stubs/libkernel32.so
	gcc -Wall -shared -fPIC -o $@ $< -Lstubs -lkernel32 -Wl,-rpath,'$$ORIGIN'

test: stubs
	dotnet build tests
	xvfb-run -a mono $(XUNIT) tests/bin/Debug/net48/QMNetworkCtrl.Tests.dll -noshadow

run: stubs
	dotnet build src
	cp stubs/qmconfig $(BIN)/
	mkdir -p $(BIN)/BIN && cp stubs/services/QMSvc $(BIN)/BIN/QMSrvr.exe
	mono $(BIN)/QMNetworkCtrl.exe

.PHONY: stubs test run
