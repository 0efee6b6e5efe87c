# `make test` builds the native stand-ins in stubs/, the library and its tests, then runs the tests
# under Mono; `make example` builds and starts the example (PORT=9000 by default).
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

PORT = 9000
example: $(STUBS)
	dotnet build example/zaldeTix.Example.vbproj
	cd example/bin/Debug/net48 && MONO_IOMAP=all mono zaldeTix.Example.exe $(PORT)

.PHONY: test build example
