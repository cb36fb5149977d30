#!/usr/bin/env bash
# serve.sh start: builds, then starts the SQL Server stand-in, fastcgi-mono-server4 and nginx, each
# with its output in run/; the page is then at http://127.0.0.1:8080/TestGengou.aspx.
# serve.sh stop: stops them. serve.sh test: starts them, runs the tests, stops them.
set -e
cd "$(dirname "$0")"
mkdir -p run
wait_port() { for i in $(seq 60); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep 1; done; echo "port $1 did not open"; exit 1; }
start() {
    dotnet build src/App.vbproj -nologo -v q
    dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
    mono stubs/SqlServer/bin/SqlServer.exe 14330 src/App_Data/SENCOM.sql > run/sqlserver.log 2>&1 &
    echo $! > run/sqlserver.pid
    fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
    echo $! > run/fastcgi.pid
    nginx -p "$PWD/run/" -c "$PWD/nginx.conf" -e "$PWD/run/nginx-error.log"
    wait_port 14330; wait_port 9000; wait_port 8080
    echo "open http://127.0.0.1:8080/TestGengou.aspx"
}
stop() {
    nginx -p "$PWD/run/" -c "$PWD/nginx.conf" -e "$PWD/run/nginx-error.log" -s stop || true
    kill $(cat run/sqlserver.pid run/fastcgi.pid) 2>/dev/null || true
}
case "${1:-start}" in
start) start ;;
stop) stop ;;
test) start; trap stop EXIT; dotnet test tests -nologo ;;
esac
