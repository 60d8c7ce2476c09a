#!/bin/sh
# Builds the native stand-ins into the folder $1, under the names .NET probes for
# DllImport("sDSPv1.dll") and DllImport("sRESv1.dll"): libsDSPv1.dll.so is compiled from
# sDSPv1.c over FFTW; libsRESv1.dll.so is Debian's libresample1, which has the API sRES.vb calls.
set -e
mkdir -p "$1"
gcc -shared -fPIC -O2 -Wall -o "$1/libsDSPv1.dll.so" "$(dirname "$0")/sDSPv1/sDSPv1.c" -lfftw3 -lm -lpthread
ln -sf "$(/sbin/ldconfig -p | awk '/libresample\.so\.1 /{print $NF; exit}')" "$1/libsRESv1.dll.so"
