#!/usr/bin/env bash
# Starts the web application: builds everything, starts the SQL Server stand-in with a fresh database
# ArchiOffice (the create-tables script plus the sample data of stubs/SampleData), fastcgi-mono-server4
# with the site root and nginx on 127.0.0.1:8080 (also serving the update-server files), and prints the
# start page's URL. Runs until Ctrl-C, then stops what it started.
set -u
source "$(dirname "$0")/common.sh"
for port in 1433 5555 "$WEB_PORT"; do
    if (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null; then
        echo "port $port is in use (is another start or test run going?)" >&2; exit 1
    fi
done
build_all || exit 1
rm -rf "$RUN/web-data"
start_sqlserver "$RUN/web-data" || exit 1
trap 'stop_site; stop_sqlserver' EXIT
trap 'exit 0' INT TERM
sample="$ROOT/stubs/SampleData/sample_data.sql"
[ -f "$sample" ] || { echo "no sample data yet ($sample): the database starts empty" >&2; sample=""; }
make_database ArchiOffice ${sample:+"$sample"} || { echo "the database could not be made" >&2; exit 1; }
start_site || exit 1
echo "The web application runs: open $WEB_URL/Default.aspx and sign in. Ctrl-C stops it."
echo "(logs: $RUN/fastcgi.log, $RUN/nginx/error.log, $RUN/sqlserver.log)"
# Waits in the background so that Ctrl-C or a TERM ends the wait at once (and the EXIT trap stops all).
sleep infinity &
sleeper=$!
trap 'kill "$sleeper" 2>/dev/null; stop_site; stop_sqlserver' EXIT
wait "$sleeper"
