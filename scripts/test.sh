#!/usr/bin/env bash
# Builds everything and runs all the tests (the SQL Server stand-in and a display are started here).
set -u
source "$(dirname "$0")/common.sh"
build_all || { echo "build failed"; exit 1; }
ensure_display
start_sqlserver "$RUN/test-data-$$" || exit 1
trap 'stop_site; stop_sqlserver' EXIT
# The site for the HTTP tests, on a database from the create script only (each test makes its own data).
{ make_database ArchiOffice && start_site; } || echo "the site did not start: its HTTP tests will fail" >&2
export AO_TEST_BASE_URL="$WEB_URL/" AO_SITE_DIR="$SITE"
passed=0; failed=0; status=0
for dll in tests/App.Tests/bin/Debug/net48/App.Tests.dll tests/Tool.Tests/bin/Debug/net48/Tool.Tests.dll; do
    xml="$RUN/$(basename "$dll" .dll).xml"
    (cd "$ROOT/$(dirname "$dll")" && timeout 1800 mono "$XUNIT" "$(basename "$dll")" -noshadow -xml "$xml") || status=1
    if [ -f "$xml" ]; then
        read -r p f < <(python3 -c "import sys,xml.etree.ElementTree as E; a=E.parse(sys.argv[1]).getroot().find('assembly'); print(int(a.get('passed')), int(a.get('failed'))+int(a.get('errors') or 0))" "$xml")
        passed=$((passed + p)); failed=$((failed + f))
    else
        status=1
    fi
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
