RUNNER = $${NUGET_PACKAGES:-$$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

.PHONY: build test run

stubs/libwinmm.so: stubs/winmm.c
	gcc -shared -fPIC -O2 -Wall -o $@ $< -lpthread

build: stubs/libwinmm.so
	dotnet build src/MIDItester.vbproj

test: stubs/libwinmm.so
	dotnet build tests/MIDItester.Tests.vbproj
	LD_LIBRARY_PATH=$(CURDIR)/stubs xvfb-run -a mono $(RUNNER) tests/bin/Debug/net48/MIDItester.Tests.dll

run: build
	LD_LIBRARY_PATH=$(CURDIR)/stubs mono src/bin/Debug/net48/MIDItester.exe
