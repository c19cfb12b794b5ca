#!/usr/bin/env bash
# Builds RenraRel.exe and runs it under Mono on the current DISPLAY.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/RenraRel.vbproj -nologo -v q
cd src/bin/Debug/net48
MONO_IOMAP=all mono RenraRel.exe
