#!/usr/bin/env bash
# Installs what a new machine lacks (Mono, and LibreOffice for the Word and Excel stand-in) and
# builds the stand-in as stubs/office/libole32.so. Run as root.
set -eu
cd "$(dirname "$0")"
packages="mono-devel libreoffice-writer-nogui libreoffice-calc-nogui"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
gcc -shared -fPIC -O2 -o stubs/office/libole32.so stubs/office/office.c
