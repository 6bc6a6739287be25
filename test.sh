#!/bin/bash
# Builds the service, the stand-ins and the tests, starts them all (./start.sh), runs the tests
# against the started service under Mono, and stops everything again.
ROOT=$(cd "$(dirname "$0")" && pwd)
cd "$ROOT"
{ dotnet build stubs/Servers/Servers.vbproj -nologo -v q && dotnet build tests/FentaNex.Tests.vbproj -nologo -v q; } || { echo "0 passed, 1 failed"; exit 1; }
./start.sh
mono tests/bin/FentaNex.Tests.exe
rc=$?
./start.sh stop
exit $rc
