# Builds the stand-in for Windows' GL host (stubs/), the VBGL library, the game, the WebGL example
# and the tests, and runs the tests. The tests, the game and the example need an X display.
export LD_LIBRARY_PATH := $(CURDIR)/stubs$(if $(LD_LIBRARY_PATH),:$(LD_LIBRARY_PATH))
BIN = bin/Debug/net48

test: build
	cd OpenGL/tests/$(BIN) && mono xunit.console.exe OpenGL.Tests.dll $(CURDIR)/VBGL/tests/$(BIN)/VBGL.Tests.dll

build:
	$(MAKE) -C stubs
	dotnet build OpenGL/tests
	dotnet build VBGL/tests
	dotnet build VBGL/example

game: build
	mono OpenGL/src/$(BIN)/OpenGL.exe

example: build
	mono VBGL/example/$(BIN)/Example.exe

.PHONY: test build game example
