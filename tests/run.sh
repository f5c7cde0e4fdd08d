#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in and runs all tests on an X display of their
# own (xvfb-run). The stand-in is stopped again at the end.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
dotnet build CBSKeysPO.sln
bash stubs/sqlserver/start.sh
trap 'bash stubs/sqlserver/start.sh stop' EXIT
xvfb-run -a -s "-screen 0 1024x768x24" dotnet test tests/CBSKeysPO.Tests --no-build
