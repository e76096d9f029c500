#!/bin/sh
# Builds both parts and runs all their tests: dorleTro's on .NET, quadeNo's under Mono, against
# a PostgreSQL that stubs/postgres.sh starts on 127.0.0.1.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
sh stubs/postgres.sh quadeno_test
dotnet build -v q -nologo 002_quadeNo/tests
dotnet build -v q -nologo stubs/SyncServer
sh stubs/native/build.sh 002_quadeNo/tests/bin/Debug/net48
x=; [ -n "$DISPLAY" ] || x="xvfb-run -a"
(cd 002_quadeNo/tests/bin/Debug/net48 &&
  $x mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" quadeNo.Tests.dll -noshadow)
dotnet build -v q -nologo stubs/CertHost
dotnet stubs/CertHost/bin/Debug/net10.0/CertHost.dll install
dotnet test -nologo 001_dorleTro/tests
