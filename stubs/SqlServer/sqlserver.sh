#!/usr/bin/env bash
# Starts or stops the SQL Server stand-in: MariaDB in a data folder of its own (its own socket, no network,
# no system service), loaded with seed.sql, and the TDS server (Program.vb) in front of it on 127.0.0.1.
# Usage: sqlserver.sh start|stop. Settings: SQLSERVER_PORT (1433), SQLSERVER_DIR (/tmp/sawrapper-sql).
set -eu
here=$(cd "$(dirname "$0")" && pwd)
run=${SQLSERVER_DIR:-/tmp/sawrapper-sql}
port=${SQLSERVER_PORT:-1433}
sock=$run/mariadb.sock
dll=$here/bin/Release/net10.0/SqlServer.dll
asroot=; [ "$(id -u)" = 0 ] && asroot=--user=root
mariadb_up() { mariadb-admin --no-defaults -uroot --socket="$sock" ping >/dev/null 2>&1; }
tds_up() { (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; }
wait_for() { for _ in $(seq 100); do "$1" && return 0; sleep 0.2; done; echo "sqlserver: $1 failed, see $run/*.log" >&2; exit 1; }
stop_pid() {
    local pid; pid=$(cat "$1" 2>/dev/null) || return 0
    kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done; rm -f "$1"
}

case "${1:-}" in
start)
    mariadb_up && tds_up && exit 0
    mkdir -p "$run"
    if ! mariadb_up; then
        [ -d "$run/data/mysql" ] || mariadb-install-db --no-defaults --datadir="$run/data" $asroot \
            --auth-root-authentication-method=normal --skip-test-db >"$run/install.log" 2>&1 || { cat "$run/install.log" >&2; exit 1; }
        setsid mariadbd --no-defaults --datadir="$run/data" --socket="$sock" --skip-networking $asroot \
            --lower-case-table-names=1 --pid-file="$run/mariadb.pid" --log-error="$run/mariadb.log" </dev/null >/dev/null 2>&1 &
        wait_for mariadb_up
        mariadb --no-defaults -uroot --socket="$sock" <"$here/seed.sql"
    fi
    if ! tds_up; then
        if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.vb' -o -name '*.vbproj' \) -newer "$dll")" ]; then
            dotnet build -c Release -nologo -v q "$here/SqlServer.vbproj" >"$run/build.log" || { cat "$run/build.log"; exit 1; }
        fi
        setsid dotnet "$dll" "$port" "$sock" </dev/null >"$run/tds.log" 2>&1 &
        echo $! >"$run/tds.pid"
        wait_for tds_up
    fi ;;
stop)
    stop_pid "$run/tds.pid"
    stop_pid "$run/mariadb.pid" ;;
*)
    echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
