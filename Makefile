# make test: builds the stand-in, the library, the example and the tests, then runs the tests.
# make example: starts the example on the sample layout (needs an X display; see README.md).
export USER32_LAYOUT ?= $(CURDIR)/stubs/sample-layout.txt
export LD_LIBRARY_PATH := $(CURDIR)/build$(if $(LD_LIBRARY_PATH),:$(LD_LIBRARY_PATH))
RUNNER = $(or $(NUGET_PACKAGES),$(HOME)/.nuget/packages)/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe

build:
	mkdir -p build
	gcc -Wall -shared -fPIC -O2 -o build/libuser32.so stubs/user32/user32.c
	dotnet build example/Example.vbproj -nologo -v q -o build/example
	dotnet build tests/Tests.vbproj -nologo -v q -o build/tests

test: build
	xvfb-run -a mono $(RUNNER) build/tests/Tests.dll -noshadow -parallel none > build/tests.log; \
	status=$$?; cat build/tests.log; \
	awk '/Total:/ { gsub(",", ""); print $$3 - $$7 - $$9 " passed, " $$5 + $$7 " failed, " $$9 " skipped" }' build/tests.log; \
	exit $$status

example: build
	mono build/example/Example.exe

.PHONY: build test example
