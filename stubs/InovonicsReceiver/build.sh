#!/bin/bash
# Builds the modem-line shim (ptyline.c) that lets Mono's SerialPort open the receiver stand-in's
# pseudo-terminal; start the driver with LD_PRELOAD=/usr/local/lib/libptyline.so.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o /usr/local/lib/libptyline.so ptyline.c -ldl
