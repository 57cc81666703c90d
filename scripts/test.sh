#!/usr/bin/env bash
# Runs the tests against a fresh database and the running service.
source "$(dirname "$0")/common.sh"
trap stop_all EXIT
install_missing
start_database
load_schema fresh
build tests/ServiceInventory.Tests/ServiceInventory.Tests.vbproj
serve
SERVICE_URL="http://127.0.0.1:$PORT" dotnet test "$ROOT/tests/ServiceInventory.Tests" --no-build -nologo | tee "$RUN/test.log" || status=$?
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/\2 passed, \1 failed/p' "$RUN/test.log"
exit "${status:-0}"
