#!/usr/bin/env bash
# Starts the program under Mono with the kernel32 stand-in loaded, after starting the emulator
# stand-in unless one runs.
set -e
cd "$(dirname "$0")"
make -s -C stubs
pgrep -x snes9x-x64 > /dev/null || (stubs/snes9x-x64 > /dev/null &)
dotnet build src -c Release -v q -nologo
LD_PRELOAD="$PWD/stubs/libkernel32.so" exec mono src/bin/Release/net48/SNESRAMTool.exe
