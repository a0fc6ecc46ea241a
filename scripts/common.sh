# Shared by the start and test commands: paths, the display and the SQL Server stand-in.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
RUN="$ROOT/.run"
mkdir -p "$RUN"
export MONO_IOMAP=all
XUNIT=$(ls "$HOME"/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe 2>/dev/null)

# A display for the Windows Forms tool: Xvfb when none is set.
ensure_display() {
    if [ -z "$DISPLAY" ]; then
        export DISPLAY=:97
        if [ ! -e /tmp/.X11-unix/X97 ]; then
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
    [ -f "$RUN/sqlserver.pid" ] && kill "$(cat "$RUN/sqlserver.pid")" 2>/dev/null
    rm -f "$RUN/sqlserver.pid"
}

build_all() {
    dotnet build -c Release "$ROOT/stubs/SqlServer/SqlServer.csproj" -nologo -v q || return 1
    for p in 001_ArchiOffice/src/App.vbproj 003_TestApplication/src/TestApplication.csproj \
             tests/App.Tests/App.Tests.vbproj tests/Tool.Tests/Tool.Tests.csproj; do
        dotnet build "$ROOT/$p" -nologo -v q || return 1
    done
}
