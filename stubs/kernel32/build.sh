#!/bin/bash
# Builds libkernel32.so (the INI functions of kernel32, see kernel32.c) into a folder of the
# library path (default /usr/local/lib, as root) and refreshes the loader cache: Mono then loads
# it for every Declare/DllImport of "kernel32", from any program or test, with no dllmap.
set -e
dir=${KERNEL32_DIR:-/usr/local/lib}
mkdir -p "$dir"
gcc -shared -fPIC -O2 -Wall -o "$dir/libkernel32.so" "$(dirname "$0")/kernel32.c" -ldl
ldconfig
