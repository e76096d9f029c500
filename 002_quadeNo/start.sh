#!/bin/sh
# Starts quadeNo under Mono with its stand-ins from stubs/: builds the program and the native
# stand-ins into its folder, starts PostgreSQL on 127.0.0.1 with the clinic database "clinic"
# (created once) and lists it in the program's settings; runs under Xvfb when there is no display.
# Arguments go to quadeNo.exe (for instance /silentstart).
set -e
cd "$(dirname "$0")/.."
out=002_quadeNo/src/bin/Debug/net48
dotnet build -v q -nologo 002_quadeNo/src
sh stubs/native/build.sh "$out"
KEEP=1 sh stubs/postgres.sh clinic
grep -q '^DB=' "$out/quadeNo.cfg" ||
  echo "DB=1|Clinica (stand-in)|60|Host=127.0.0.1;Port=${PGPORT:-55432};Username=postgres;Database=clinic" >> "$out/quadeNo.cfg"
cd "$out"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 1280x800x24" mono quadeNo.exe "$@"; fi
exec mono quadeNo.exe "$@"
