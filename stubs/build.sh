#!/bin/bash
# Builds the native stand-ins (one library, stubs/bin/libispstub.so) and links it under each
# name that Mono probes for the Windows DLLs the updater calls. Put stubs/bin on LD_LIBRARY_PATH.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p bin
gcc -shared -fPIC -O2 -Wall -o bin/libispstub.so visp_200.c setupapi.c kernel32.c winusb.c device.c
for name in libVISP_200.DLL.so libsetupapi.so libkernel32.so libwinusb.so; do
    ln -sf libispstub.so "bin/$name"
done
