#!/usr/bin/env bash
# Hosts the site in src/ (built into src/bin/ by `dotnet build 002_QAChartWeb/src`) on
# http://127.0.0.1:8080/: fastcgi-mono-server4 on 127.0.0.1:9080 behind nginx (nginx.conf).
#   host.sh start   starts both and returns once the pages answer
#   host.sh stop    stops both
# Pid and log files are kept in .host/.
set -u
cd "$(dirname "$0")"
HERE=$PWD
RUN=$HERE/.host

stop() {
    local f p
    for f in "$RUN/nginx.pid" "$RUN/fastcgi.pid"; do
        [ -f "$f" ] || continue
        p=$(cat "$f")
        kill "$p" 2>/dev/null
        for _ in $(seq 50); do kill -0 "$p" 2>/dev/null || break; sleep 0.1; done
        rm -f "$f"
    done
}

case "${1:-}" in
start)
    stop
    mkdir -p "$RUN"
    MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$HERE/src" /socket=tcp:127.0.0.1:9080 \
        >"$RUN/fastcgi.log" 2>&1 </dev/null &
    echo $! >"$RUN/fastcgi.pid"
    nginx -p "$HERE/" -c "$HERE/nginx.conf" -e .host/nginx-error.log || { stop; exit 1; }
    for page in QADataService.asmx/HelloWorld SpcPage.aspx; do
        for _ in $(seq 240); do
            curl -sf -o /dev/null "http://127.0.0.1:8080/$page" && continue 2
            sleep 0.5
        done
        echo "http://127.0.0.1:8080/$page did not answer; see $RUN/fastcgi.log" >&2
        stop; exit 1
    done
    ;;
stop)
    stop
    ;;
*)
    echo "usage: $0 start | stop" >&2; exit 2
    ;;
esac
