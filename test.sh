#!/usr/bin/env bash
# Installs what is missing (Mono, Xvfb), builds, starts Xvfb and the SQL Server stand-in,
# runs the tests with `dotnet test` under Mono, and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"

missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v Xvfb >/dev/null || missing+=(xvfb)
if [ ${#missing[@]} -gt 0 ]; then
  sudo=""; [ "$(id -u)" = 0 ] || sudo=sudo
  $sudo apt-get update -qq
  $sudo env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}"
fi

pids=()
db=$(mktemp -d)
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; rm -rf "$db"; }
trap cleanup EXIT

# A free X display for the form and Application.DoEvents.
n=90
while [ -e "/tmp/.X$n-lock" ] || [ -e "/tmp/.X11-unix/X$n" ]; do n=$((n + 1)); done
Xvfb ":$n" -screen 0 1024x768x24 -nolisten tcp >/dev/null 2>&1 &
pids+=($!)
export DISPLAY=":$n"
for _ in $(seq 50); do [ -e "/tmp/.X11-unix/X$n" ] && break; sleep 0.1; done

# The SQL Server stand-in on 127.0.0.1:1433, with a database file of this run only.
if (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  echo "something already listens on 127.0.0.1:1433: stop it first" >&2; exit 1
fi
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$db/RXDATASQL.db" &
pids+=($!)
for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done

export MONO_IOMAP=all
dotnet test tests/RenraRel.Tests.vbproj -nologo
