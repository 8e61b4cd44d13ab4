#!/usr/bin/env bash
# Builds every part into bin/ (the install folder) and runs all tests.
# The tests' Mono process gets the kernel32 stand-in, MONO_IOMAP=all and the display (default :99).
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p bin
gcc -shared -fPIC -O2 -Wall -o bin/libkernel32.so stubs/kernel32/kernel32.c -ldl
dotnet build GammaUpdater.sln
dotnet test GammaUpdater.sln --no-build \
  -e LD_PRELOAD="$PWD/bin/libkernel32.so" -e LD_LIBRARY_PATH="$PWD/bin" \
  -e MONO_IOMAP=all -e DISPLAY="${DISPLAY:-:99}"
