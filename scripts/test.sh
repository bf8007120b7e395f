#!/usr/bin/env bash
# Builds every part and runs all tests: builds the solution, starts the services the tests need (PostgreSQL,
# the SQL Server stand-in, the site; Xvfb when DISPLAY is unset), then `dotnet test` of the solution.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all COMPUTERNAME="${COMPUTERNAME:-$(hostname)}"
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:99
fi
dotnet build MIVERIX.slnx
bash scripts/start-site.sh
dotnet test MIVERIX.slnx --no-build -m:1   # one test project at a time: they share the site and the databases
