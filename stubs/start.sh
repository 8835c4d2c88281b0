#!/bin/sh
# Starts the program on one item path, as Windows would, with the stand-ins of stubs/: drive-letter
# paths ("C:\docs\a.txt") lie under $WIN_DRIVES (default ./drives), mapped by the DLL stand-in.
bin=$(cd "$(dirname "$0")/../src/bin/Debug/net48" && pwd)
export WIN_DRIVES="$(mkdir -p "${WIN_DRIVES:-drives}" && cd "${WIN_DRIVES:-drives}" && pwd)"
mkdir -p "$WIN_DRIVES/C/Users/$(id -un)"
LD_PRELOAD="$bin/libkernel32.so" exec mono "$bin/App.exe" "$@"
