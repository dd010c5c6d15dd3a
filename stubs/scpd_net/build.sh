#!/bin/bash
# Builds the scpd_net.dll stand-in as bin/libscpd_net.so; the 004 project copies it beside its assembly.
cd "$(dirname "$0")" && mkdir -p bin && gcc -shared -fPIC -O2 -Wall -o bin/libscpd_net.so scpd_net.c
