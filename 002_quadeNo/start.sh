#!/bin/sh
# Starts quadeNo under Mono with its stand-ins from stubs/: builds the program and the native
# stand-ins into its folder, starts PostgreSQL on 127.0.0.1 with the clinic database "clinic"
# (created once) and the sync service stand-in on 127.0.0.1:${SYNC_PORT:-5080}, and points the
# program's settings at both; runs under Xvfb when there is no display.
# Arguments go to quadeNo.exe (for instance /silentstart).
set -e
cd "$(dirname "$0")/.."
out=002_quadeNo/src/bin/Debug/net48
port=${SYNC_PORT:-5080}
dotnet build -v q -nologo 002_quadeNo/src
dotnet build -v q -nologo stubs/SyncServer
sh stubs/native/build.sh "$out"
KEEP=1 sh stubs/postgres.sh clinic
grep -q '^DB=' "$out/quadeNo.cfg" ||
  echo "DB=1|Clinica (stand-in)|60|Host=127.0.0.1;Port=${PGPORT:-55432};Username=postgres;Database=clinic" >> "$out/quadeNo.cfg"
grep -q '^LSYN_URL=' "$out/quadeNo.cfg" || echo "LSYN_URL=http://127.0.0.1:$port" >> "$out/quadeNo.cfg"
dotnet stubs/SyncServer/bin/Debug/net10.0/SyncServer.dll "$port" &
server=$!
trap 'kill $server' EXIT
cd "$out"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then xvfb-run -a -s "-screen 0 1280x800x24" mono quadeNo.exe "$@"; else mono quadeNo.exe "$@"; fi
