#!/usr/bin/env bash
# Builds and starts the page on a fresh database, runs the tests against it, then stops what it started.
set -uo pipefail
cd "$(dirname "$0")"
./start.sh --fresh || { ./stop.sh; exit 1; }
TMPDIR=$PWD/.run/tmp dotnet test tests/Tests.vbproj
rc=$?
./stop.sh
exit $rc
