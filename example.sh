#!/usr/bin/env bash
# Starts MariaDB and the SQL Server stand-in when they are not running, then builds and runs the example.
set -euo pipefail
cd "$(dirname "$0")"
stop=""
trap 'kill $stop 2>/dev/null || true' EXIT
source stubs/start.sh
dotnet build example -nologo -v q
mono example/bin/Debug/net48/LibDbCommonExample.exe
