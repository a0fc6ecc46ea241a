#!/usr/bin/env bash
# Builds everything and runs all the tests (the SQL Server stand-in and a display are started here).
set -u
source "$(dirname "$0")/common.sh"
build_all || { echo "build failed"; exit 1; }
find_xunit || { echo "no test runner: no test was run"; exit 1; }
ensure_display
trap 'stop_site; stop_sqlserver' EXIT
passed=0; failed=0; status=0

# run_tests DLL: runs one test assembly with xunit's console runner and adds up its results.
run_tests() {
    local dll="$1" xml="$RUN/$(basename "$1" .dll).xml"
    rm -f "$xml"
    (cd "$ROOT/$(dirname "$dll")" && timeout 1800 mono "$XUNIT" "$(basename "$dll")" -noshadow -xml "$xml") || status=1
    if [ -f "$xml" ]; then
        read -r p f < <(python3 -c "import sys,xml.etree.ElementTree as E; a=E.parse(sys.argv[1]).getroot().find('assembly'); print(int(a.get('passed')), int(a.get('failed'))+int(a.get('errors') or 0))" "$xml")
        passed=$((passed + p)); failed=$((failed + f))
    else
        status=1
    fi
}

# The converter and the tool first, on a stand-in of their own: the 2010/2011 source is database
# archioffice, which is the site's database name too.
start_sqlserver "$RUN/test-data-tool-$$" || exit 1
run_tests tests/Tool.Tests/bin/Debug/net48/Tool.Tests.dll
stop_sqlserver
# Then the site for the HTTP tests, on a database from the create script only (each test makes its own data).
start_sqlserver "$RUN/test-data-web-$$" || exit 1
{ make_database ArchiOffice && start_site; } || echo "the site did not start: its HTTP tests will fail" >&2
export AO_TEST_BASE_URL="$WEB_URL/" AO_SITE_DIR="$SITE"
run_tests tests/App.Tests/bin/Debug/net48/App.Tests.dll
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
