# make test: builds the card-reader stand-in, the program and its tests, and runs the tests under Xvfb
# make run: starts the program under Mono with the stand-in reader and its sample readers
XUNIT = $(shell dotnet nuget locals global-packages --list | sed 's/^[^:]*: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
LECTORES ?= stubs/winscard/lectores.txt
export LD_LIBRARY_PATH := $(CURDIR)/stubs/winscard/bin

build:
	mkdir -p stubs/winscard/bin
	gcc -shared -fPIC -O2 -o stubs/winscard/bin/libwinscard.so stubs/winscard/winscard.c -lpthread
	dotnet build tests/TachoDirect.Tests.vbproj

test: build
	xvfb-run -a mono $(XUNIT) tests/bin/Debug/net48/TachoDirect.Tests.dll

run: build
	WINSCARD_LECTORES=$(abspath $(LECTORES)) mono src/bin/Debug/net48/TachoDirect.exe

.PHONY: build test run
