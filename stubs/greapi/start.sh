#!/usr/bin/env bash
# Stand-in for the GRE web API: builds it and starts it in the background on 127.0.0.1:18080,
# unless something already listens there. Safe to run again; works from any directory.
# Log: /tmp/greapi.log (build output: /tmp/greapi-build.log).
set -euo pipefail

PORT=18080
HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
LOG=/tmp/greapi.log
BUILD_LOG=/tmp/greapi-build.log

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; }

if listening; then
    echo "Something already listens on 127.0.0.1:$PORT; not starting another."
    exit 0
fi

if ! dotnet build "$HERE/GreApi.vbproj" -c Release -nologo >"$BUILD_LOG" 2>&1; then
    cat "$BUILD_LOG" >&2
    echo "Build failed; see $BUILD_LOG" >&2
    exit 1
fi

setsid nohup dotnet "$HERE/bin/Release/net10.0/GreApi.dll" "$PORT" >"$LOG" 2>&1 < /dev/null &
echo "Started GRE stand-in (pid $!), log $LOG"

for _ in $(seq 1 60); do
    if listening; then
        echo "Listening on http://127.0.0.1:$PORT/"
        exit 0
    fi
    sleep 0.5
done
echo "It did not answer on 127.0.0.1:$PORT within 30 s; see $LOG" >&2
exit 1
