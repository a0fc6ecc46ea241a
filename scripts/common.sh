# Shared by the start and test commands: paths, the display and the SQL Server stand-in.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN="$ROOT/.run"
mkdir -p "$RUN"
export MONO_IOMAP=all
# The pages put dates into SQL and parse typed dates with the process culture: keep it the invariant one
# (MM/dd/yyyy) whatever the machine's locale.
export LC_ALL=C.UTF-8

# A display for the Windows Forms tool: Xvfb when none is set.
ensure_display() {
    if [ -z "${DISPLAY:-}" ]; then
        export DISPLAY=:97
        # A server left by an earlier run is reused; a stale lock of a dead one is cleared.
        if ! kill -0 "$(cat /tmp/.X97-lock 2>/dev/null | tr -d ' ')" 2>/dev/null; then
            rm -f /tmp/.X97-lock /tmp/.X11-unix/X97
            Xvfb :97 -screen 0 1280x1024x24 >"$RUN/xvfb.log" 2>&1 &
            sleep 2
        fi
    fi
}

# wait_port PORT: waits up to 60 s for a listener on 127.0.0.1:PORT.
wait_port() {
    for _ in $(seq 1 120); do
        (exec 3<>/dev/tcp/127.0.0.1/"$1") 2>/dev/null && return 0
        sleep 0.5
    done
    echo "nothing listens on port $1" >&2; return 1
}

# start_sqlserver DATADIR: the SQL Server stand-in with its databases in DATADIR.
start_sqlserver() {
    local data="$1"
    mkdir -p "$data"
    python3 - "$ROOT/stubs/SqlServer/settings.json" "$data" "$RUN/sqlserver.json" <<'PY'
import json, sys
s = json.load(open(sys.argv[1])); s["DataFolder"] = sys.argv[2]
json.dump(s, open(sys.argv[3], "w"), indent=2)
PY
    dotnet "$ROOT/stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll" "$RUN/sqlserver.json" >"$RUN/sqlserver.log" 2>&1 &
    echo $! >"$RUN/sqlserver.pid"
    wait_port 1433
}

stop_sqlserver() {
    local pid
    pid=$(cat "$RUN/sqlserver.pid" 2>/dev/null) || return 0
    kill "$pid" 2>/dev/null
    # Waits for it to let go of its ports.
    for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
    rm -f "$RUN/sqlserver.pid"
}

# find_xunit: sets XUNIT to xunit's console runner in the package folder the restore used (NUGET_PACKAGES
# when set); run after build_all, which restores it.
find_xunit() {
    local pkgs
    pkgs=$(dotnet nuget locals global-packages --list | sed -n 's/^global-packages: *//p')
    XUNIT="${pkgs%/}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
    [ -f "$XUNIT" ] || { echo "xunit's console runner is not at $XUNIT" >&2; return 1; }
}

build_all() {
    dotnet build -c Release "$ROOT/stubs/SqlServer/SqlServer.csproj" -nologo -v q || return 1
    for p in 001_ArchiOffice/src/App.vbproj 003_TestApplication/src/TestApplication.csproj \
             tests/App.Tests/App.Tests.vbproj tests/Tool.Tests/Tool.Tests.csproj; do
        dotnet build "$ROOT/$p" -nologo -v q || return 1
    done
}

# --- The web application (scripts/start-web.sh and the HTTP tests of scripts/test.sh) ---
SITE="$ROOT/001_ArchiOffice/src"
# The port is fixed: web.config names it in the update-server settings (gc_NewsURL, gs_PatchUpdateURL).
WEB_PORT=8080
WEB_URL="http://127.0.0.1:$WEB_PORT"

# make_database NAME [FILE.sql ...]: on the running SQL Server stand-in, the database NAME made by the
# conversion tool's AONewDB from Script/AO2013_CreateTables.sql, then each file's batches (split on GO).
make_database() {
    local tool="$ROOT/003_TestApplication/src/bin/Debug/net48"
    mcs -nologo -r:System.Data.dll -r:"$tool/TestApplication.exe" -out:"$RUN/MakeDatabase.exe" \
        "$ROOT/scripts/MakeDatabase.cs" || return 1
    MONO_PATH="$tool" mono "$RUN/MakeDatabase.exe" 127.0.0.1,1433 sa admin "$1" \
        "$tool/Script/AO2013_CreateTables.sql" "${@:2}" | sed 's/^/MakeDatabase: /'
    return "${PIPESTATUS[0]}"
}

# start_site: fastcgi-mono-server4 serving the site root, and nginx on 127.0.0.1:$WEB_PORT passing the
# pages to it and serving the update-server files (stubs/UpdateServer) at /UserService/.
start_site() {
    local ngx="$RUN/nginx" user=""
    stop_site
    mkdir -p "$ngx"
    [ "$(id -u)" = 0 ] && user="user root;"
    sed -e "s|@RUN@|$RUN|g" -e "s|@SITE@|$SITE|g" -e "s|@PORT@|$WEB_PORT|g" -e "s|@USER@|$user|g" \
        -e "s|@UPDATES@|$ROOT/stubs/UpdateServer|g" "$ROOT/scripts/nginx.conf.template" >"$ngx/nginx.conf"
    rm -f "$RUN/fastcgi.sock"
    (cd "$RUN" && exec fastcgi-mono-server4 /applications=/:"$SITE" /socket=unix:"$RUN/fastcgi.sock" \
        /loglevels=Standard >"$RUN/fastcgi.log" 2>&1) &
    echo $! >"$RUN/fastcgi.pid"
    nginx -c "$ngx/nginx.conf" >"$ngx/stdout.log" 2>&1 &
    echo $! >"$RUN/nginx.pid"
    for _ in $(seq 1 120); do [ -S "$RUN/fastcgi.sock" ] && break; sleep 0.5; done
    [ -S "$RUN/fastcgi.sock" ] || { echo "fastcgi-mono-server4 did not start (see $RUN/fastcgi.log)" >&2; return 1; }
    wait_port "$WEB_PORT" || { echo "nginx did not start (see $ngx/error.log)" >&2; return 1; }
    # The first request compiles the pages; made here, it keeps that wait out of the browser's way.
    curl -s -o /dev/null --max-time 300 "$WEB_URL/Default.aspx"
    return 0
}

stop_site() {
    local p
    for p in nginx fastcgi; do
        [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null
        rm -f "$RUN/$p.pid"
    done
    rm -f "$RUN/fastcgi.sock"
}
