#!/usr/bin/env bash
# Starts the conversion tool (under Xvfb when there is no display) with the SQL Server stand-in running.
set -u
source "$(dirname "$0")/common.sh"
build_all || exit 1
ensure_display
start_sqlserver "$RUN/data" || exit 1
trap 'stop_sqlserver' EXIT
echo "The conversion tool runs on display $DISPLAY; the SQL Server stand-in answers on 127.0.0.1:1433 (login sa) and 5555."
cd "$ROOT/003_TestApplication/src/bin/Debug/net48" && mono TestApplication.exe
