#!/usr/bin/env bash
# ./run.sh start : starts MariaDB, the SQL Server stand-in, fastcgi-mono-server4 and nginx, and stays up until stopped.
# ./run.sh test  : builds, starts the same, runs the tests, and stops what it started.
# Data, pids and logs go to $BT_STATE (default /tmp/bttext-state), outside the repo.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
state=${BT_STATE:-/tmp/bttext-state}
sock="$state/mysqld.sock"
pids=()

stop() {
    for pid in "${pids[@]}"; do kill "$pid" 2>/dev/null || true; done
    wait 2>/dev/null || true
}
trap stop EXIT
trap 'exit 130' INT TERM

wait_for() {
    for _ in $(seq 1 240); do
        if "$@" >/dev/null 2>&1; then return 0; fi
        sleep 0.5
    done
    echo "run.sh: timed out waiting for: $*" >&2
    return 1
}
port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

build() {
    dotnet build "$root/src/BTTextMessengerWebService.vbproj" -nologo -v q
    dotnet build "$root/stubs/SqlServerStandIn/SqlServerStandIn.vbproj" -nologo -v q
}

start() {
    mkdir -p "$state"
    ln -sfn "$root/src" "$state/src"
    if [ ! -d "$state/mysql" ]; then
        mariadb-install-db --user=root --datadir="$state/mysql" --auth-root-authentication-method=socket > "$state/mariadb-install.log"
    fi
    mariadbd --user=root --datadir="$state/mysql" --socket="$sock" --bind-address=127.0.0.1 --port=3306 \
        --pid-file="$state/mariadb.pid" --log-error="$state/mariadb.log" &
    pids+=($!)
    wait_for mariadb-admin --socket="$sock" ping
    mariadb --socket="$sock" -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS btdb;
CREATE USER IF NOT EXISTS 'btuser'@'localhost' IDENTIFIED BY 'btpass';
CREATE USER IF NOT EXISTS 'btuser'@'%' IDENTIFIED BY 'btpass';
GRANT ALL ON btdb.* TO 'btuser'@'localhost';
GRANT ALL ON btdb.* TO 'btuser'@'%';
SQL
    mariadb --socket="$sock" -uroot btdb < "$root/src/App_Data/schema.sql"
    dotnet "$root/stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll" > "$state/standin.log" 2>&1 &
    pids+=($!)
    wait_for port_open 1433
    fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:9000 > "$state/fastcgi.log" 2>&1 &
    pids+=($!)
    nginx -c "$root/nginx.conf" -p "$state/" -e "$state/nginx-error.log" &
    pids+=($!)
    wait_for port_open 9000
    wait_for port_open 8080
}

case "${1:-}" in
    start)
        build
        start
        echo "Serving http://127.0.0.1:8080/WebService1.asmx (Ctrl-C stops)"
        wait
        ;;
    test)
        build
        start
        dotnet test "$root/tests/BTTextMessengerWebService.Tests.vbproj" -nologo
        ;;
    *)
        echo "usage: ./run.sh start|test" >&2
        exit 2
        ;;
esac
