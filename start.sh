#!/usr/bin/env bash
# Builds and starts the SQL Server stand-in (unless one is listening already) and the program.
# ./start.sh --fresh starts the stand-in from a new database. Without a display the program runs under Xvfb on :99.
set -e
cd "$(dirname "$0")"
dotnet build stubs/SqlServer -nologo -v q -clp:ErrorsOnly
dotnet build src -nologo -v q -clp:ErrorsOnly
if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
    dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$@" &
    for i in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
fi
if [ -z "$DISPLAY" ]; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
    export DISPLAY=:99
fi
# The runtime is copied under the program's name, so the process has that name (the single-copy check reads it).
runtime=$(readlink -f "$(command -v mono)")
cmp -s "$runtime" src/bin/Debug/net48/ConsumableManagement || cp "$runtime" src/bin/Debug/net48/ConsumableManagement
cd src/bin/Debug/net48 && MONO_IOMAP=all exec ./ConsumableManagement ConsumableManagement.exe
