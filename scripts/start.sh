#!/usr/bin/env bash
# Serves the web service on http://127.0.0.1:$PORT (default 8080) until stopped.
source "$(dirname "$0")/common.sh"
trap stop_all EXIT
install_missing
start_database
load_schema
build
serve
echo "serving http://127.0.0.1:$PORT/ServiceInventory.asmx (Ctrl+C stops)"
wait
