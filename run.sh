#!/usr/bin/env bash
# ./run.sh start: builds, then serves the web client on http://127.0.0.1:8080/ (the Visual Basic
# part at /, the C# part at /cs/) until Ctrl-C.
# ./run.sh test: starts the same in the background and runs the tests of both parts.
set -euo pipefail
cd "$(dirname "$0")"
root=$(pwd)
run=$root/.run
pids=()

build() {
    dotnet build stubs/SqlServer -o "$run/sqlserver" -nologo -v q
    dotnet build stubs/SignIn -nologo -v q
    dotnet build VisualBasic/src -nologo -v q
    dotnet build CSharp/src -nologo -v q
    cp stubs/SignIn/bin/SignIn.dll VisualBasic/src/bin/
    cp stubs/SignIn/bin/SignIn.dll CSharp/src/bin/
}

wait_port() {
    for _ in $(seq 1 100); do
        (echo > "/dev/tcp/127.0.0.1/$1") 2> /dev/null && return 0
        sleep 0.3
    done
    echo "nothing answers on port $1" >&2
    return 1
}

stop() {
    for pid in "${pids[@]}"; do kill "$pid" 2> /dev/null || true; done
    wait 2> /dev/null || true
}

start() {
    mkdir -p "$run"
    trap stop EXIT
    trap "exit 130" INT TERM
    "$run/sqlserver/SqlServer" 14330 VisualBasic/src/App_Data/schema.sql stubs/SqlServer/sample.sql > "$run/sqlserver.log" 2>&1 &
    pids+=($!)
    fastcgi-mono-server4 "/applications=/:$root/VisualBasic/src/,/cs:$root/CSharp/src/" \
        /socket=tcp:127.0.0.1:9087 > "$run/fastcgi.log" 2>&1 &
    pids+=($!)
    sed -e "s#@ROOT@#$root#g" -e "s#@RUN@#$run#g" nginx.conf > "$run/nginx.conf"
    nginx -c "$run/nginx.conf" -p "$run/" &
    pids+=($!)
    wait_port 14330
    wait_port 9087
    wait_port 8080
}

build
case "${1:-}" in
    start)
        start
        echo "The web client: http://127.0.0.1:8080/ (Visual Basic), http://127.0.0.1:8080/cs/ (C#). Ctrl-C stops it."
        wait
        ;;
    test)
        start
        status=0
        for tests in VisualBasic/tests CSharp/tests; do
            if [ -d "$tests" ]; then dotnet test "$tests" -nologo || status=1; fi
        done
        exit $status
        ;;
    *)
        echo "usage: ./run.sh start|test" >&2
        exit 2
        ;;
esac
