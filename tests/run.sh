#!/usr/bin/env bash
# Builds the program and the tests, starts the SQL Server stand-in on a new database (stopping one that runs)
# and runs the tests with the xunit console runner under Mono and Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build stubs/SqlServer -nologo -v q -clp:ErrorsOnly
dotnet build tests -nologo -v q -clp:ErrorsOnly
pkill -f SqlServer.dll && sleep 1 || true
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --fresh > tests/bin/sqlserver.log 2>&1 &
server=$!
trap 'kill $server' EXIT
for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
cd tests/bin/Debug/net48
set -o pipefail
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" mono xunit.console.exe ConsumableManagement.Tests.dll -parallel none -noshadow "$@" | tee ../../summary.txt
awk '/Total:/ { gsub(",", ""); print "tests: " $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed, " $9 " skipped" }' ../../summary.txt
