#!/usr/bin/env bash
# Builds everything and runs all the tests: builds the ptyserial library that lets Mono's
# SerialPort open the module stand-in's pseudo-terminal, and gives the window tests an X server.
set -euo pipefail
cd "$(dirname "$0")"
gcc -shared -fPIC -o stubs/ptyserial/ptyserial.so stubs/ptyserial/ptyserial.c -ldl
dotnet build SiPMBiasTools.slnx
export MONO_IOMAP=all LD_PRELOAD="$PWD/stubs/ptyserial/ptyserial.so"
xvfb-run -a dotnet test SiPMBiasTools.slnx --no-build -m:1
