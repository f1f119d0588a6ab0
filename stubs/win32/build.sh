#!/bin/sh
# Builds the Win32 stand-in (libwin32stub.so) with the machine's C compiler.
cd "$(dirname "$0")" && ${CC:-cc} -shared -fPIC -O2 -o libwin32stub.so win32stub.c
