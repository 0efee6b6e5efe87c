# Builds the native stand-ins in stubs/, the library and its tests, then runs the tests under Mono.
RUNNER = $(HOME)/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
OUT = tests/bin/Debug/net48
FFMPEG = $(shell pkg-config --cflags --libs libavformat libavcodec libswresample libswscale libavutil)
STUBS = stubs/build/libcalneRelCodecLibrary.so stubs/build/libfaac.so

test: build
	cd $(OUT) && MONO_IOMAP=all mono $(RUNNER) zaldeTix.Tests.dll -parallel none -noshadow

build: $(STUBS)
	dotnet build tests/zaldeTix.Tests.vbproj

stubs/build/libcalneRelCodecLibrary.so: stubs/calneRelCodecLibrary/calneRelCodecLibrary.c
stubs/build/libfaac.so: stubs/libfaac/libfaac.c
$(STUBS):
	mkdir -p stubs/build
	gcc -shared -fPIC -O2 -Wall -o $@ $^ $(FFMPEG)

.PHONY: test build
