#!/usr/bin/env bash
# Builds RenraRel.exe and runs it under Mono on the current DISPLAY. When nothing listens on
# 127.0.0.1:1433 yet, it first starts the SQL Server stand-in (stubs/SqlServer) with the
# database file stubs/SqlServer/RXDATASQL.db, and stops it when the program ends.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/RenraRel.vbproj -nologo -v q
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
  dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll stubs/SqlServer/RXDATASQL.db &
  stub=$!
  trap 'kill $stub' EXIT
  for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
cd src/bin/Debug/net48
MONO_IOMAP=all mono RenraRel.exe
