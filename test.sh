#!/usr/bin/env bash
# Installs what is missing, starts MariaDB and the SQL Server stand-in, builds and runs all tests.
set -euo pipefail
cd "$(dirname "$0")"
stop=""
trap 'kill $stop 2>/dev/null || true' EXIT
source stubs/start.sh
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
  stop="$stop $!"
  export DISPLAY=:99
  for i in $(seq 50); do [ -e /tmp/.X11-unix/X99 ] && break; sleep 0.2; done
fi
dotnet test tests/LibDbCommon.Tests
