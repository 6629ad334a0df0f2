#!/usr/bin/env bash
# The project's commands (see README.md):
#   ./run.sh test         builds every part and runs all tests
#   ./run.sh web          serves the web site and its service on http://127.0.0.1:8080/
#   ./run.sh taskmanager  runs the task manager (with the web site it uploads to)
# Each starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:14330 first.
set -u
cd "$(dirname "$0")"
ROOT=$PWD
export MONO_IOMAP=all
SQLPORT=14330
MAILPORT=2525
XUNIT=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
PIDS=()

cleanup() {
    "$ROOT/002_QAChartWeb/host.sh" stop >/dev/null 2>&1
    for p in "${PIDS[@]}"; do kill "$p" 2>/dev/null; done
    wait 2>/dev/null
}
trap cleanup EXIT
trap 'exit 130' INT TERM

build() { dotnet build --nologo -v q -clp:"ErrorsOnly;NoSummary" "$1" >&2 || exit 1; }

# The SQL Server stand-in, over SQLite files in $1 (created from the schema when missing).
start_sql() {
    build stubs/SqlServer
    dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$SQLPORT" "$1" 001_MIMENO/db/QA.sql >"$1/sql.log" 2>&1 &
    PIDS+=($!)
    for _ in $(seq 150); do
        (exec 3<>/dev/tcp/127.0.0.1/$SQLPORT) 2>/dev/null && return 0
        sleep 0.2
    done
    echo "the SQL Server stand-in did not start:" >&2; cat "$1/sql.log" >&2; exit 1
}

start_web() {
    build 002_QAChartWeb/src
    002_QAChartWeb/host.sh start || exit 1
}

# Runs one xunit test assembly under Mono and adds its counts to the totals.
PASSED=0; FAILED=0
run_tests() {
    local out
    out=$(mktemp)
    "$@" 2>&1 | tee "$out"
    local line
    line=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$out" | tail -1)
    if [ -z "$line" ]; then FAILED=$((FAILED + 1)); return; fi
    set -- $(echo "$line" | tr -dc '0-9 ')
    PASSED=$((PASSED + $1 - $2 - $3 - $4)); FAILED=$((FAILED + $2 + $3))
}

case "${1:-}" in
test)
    for p in 001_MIMENO/MIMENO.Tests 002_QAChartWeb/QAChartWeb.Tests 003_QATaskManager/QATaskManager.Tests; do
        [ -d "$p" ] && build "$p"
    done
    DATA=$(mktemp -d)
    start_sql "$DATA"
    [ -d 002_QAChartWeb/QAChartWeb.Tests ] && start_web
    run_tests xvfb-run -a mono "$XUNIT" 001_MIMENO/MIMENO.Tests/bin/Debug/net48/MIMENO.Tests.dll -noshadow
    [ -d 002_QAChartWeb/QAChartWeb.Tests ] && run_tests mono "$XUNIT" 002_QAChartWeb/QAChartWeb.Tests/bin/Debug/net48/QAChartWeb.Tests.dll -noshadow
    [ -d 003_QATaskManager/QATaskManager.Tests ] && run_tests mono "$XUNIT" 003_QATaskManager/QATaskManager.Tests/bin/Debug/net48/QATaskManager.Tests.dll -noshadow
    echo "$PASSED passed, $FAILED failed"
    [ "$FAILED" -eq 0 ]
    ;;
web)
    mkdir -p data
    start_sql "$ROOT/data"
    start_web
    echo "serving http://127.0.0.1:8080/SpcPage.aspx (Ctrl+C stops)"
    while :; do sleep 1; done
    ;;
taskmanager)
    mkdir -p data
    start_sql "$ROOT/data"
    start_web
    # The mail server the EMAIL task sends to (App.config's mailSettings); it prints each message.
    PYTHONUNBUFFERED=1 /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:"$MAILPORT" >data/mail.log 2>&1 &
    PIDS+=($!)
    build 003_QATaskManager/src
    cd 003_QATaskManager/src/bin/Debug/net48 && mono QATaskManager.exe
    ;;
*)
    echo "usage: ./run.sh test | web | taskmanager" >&2; exit 2
    ;;
esac
