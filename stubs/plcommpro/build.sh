#!/bin/bash
# Builds the plcommpro.dll stand-in as bin/libplcommpro.so; 015 and 007 copy it beside their assemblies
# (Mono loads it there for DllImport "plcommpro.dll" through the <Assembly>.config dllmap).
cd "$(dirname "$0")" && mkdir -p bin && gcc -shared -fPIC -O2 -Wall -o bin/libplcommpro.so plcommpro.c
