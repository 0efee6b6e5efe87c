# Builds the native stand-ins in stubs/, the library and its tests, then runs the tests under Mono.
RUNNER = $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
OUT = tests/bin/Debug/net48

test: build
	cd $(OUT) && MONO_IOMAP=all mono $(RUNNER) zaldeTix.Tests.dll -parallel none

build:
	dotnet build tests/zaldeTix.Tests.vbproj

.PHONY: test build
