#!/bin/sh
# Builds the native stand-ins into the given folders (the program's folder, the tests' folder),
# under the exact names that the program's Declare statements use.
set -e
here=$(dirname "$0")
for out in "$@"; do
  mkdir -p "$out"
  gcc -shared -fPIC -O2 -o "$out/user32.dll" "$here/user32.c"
  gcc -shared -fPIC -O2 -o "$out/CXSUPPORT.DLL" "$here/cxsupport.c"
  gcc -shared -fPIC -O2 -o "$out/hdmd.drv" "$here/hdmd.c"
  gcc -shared -fPIC -O2 -w -o "$out/cxpar.dll" "$here/cxpar.c"
done
