#!/usr/bin/env bash
# Stand-in for SQL Server: starts a PostgreSQL 15 cluster in a temporary folder and the TDS listener
# (stubs/SqlServer) in front of it. Usage: sqlserver.sh start|stop
# Ports: SQLSERVER_PORT (TDS, default 14330), SQLSERVER_PG_PORT (PostgreSQL, default 15432).
set -u
here=$(cd "$(dirname "$0")" && pwd)
port=${SQLSERVER_PORT:-14330}
pgport=${SQLSERVER_PG_PORT:-15432}
pgbin=${PG_BIN:-/usr/lib/postgresql/15/bin}
state="$(dirname "$(mktemp -u)")/sqlserver-standin.$port"
asuser() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

stop() {
  [ -f "$state/listener.pid" ] && kill "$(cat "$state/listener.pid")" 2>/dev/null
  [ -d "$state/data" ] && asuser "$pgbin/pg_ctl" -D "$state/data" -m fast -w stop > /dev/null 2>&1
  rm -rf "$state"
}

wait_port() { # host port tries
  for _ in $(seq 1 "$3"); do (exec 3<>"/dev/tcp/$1/$2") 2>/dev/null && return 0; sleep 0.5; done; return 1
}

start() {
  stop
  mkdir -p "$state" && chmod 755 "$state"
  [ "$(id -u)" = 0 ] && chown postgres "$state"
  asuser "$pgbin/initdb" -D "$state/data" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 > "$state/initdb.log" 2>&1 \
    || { cat "$state/initdb.log"; exit 1; }
  asuser "$pgbin/pg_ctl" -D "$state/data" -l "$state/data/server.log" -w \
    -o "-c listen_addresses=127.0.0.1 -p $pgport -c unix_socket_directories='$state' -c max_connections=200" start > /dev/null \
    || { cat "$state/data/server.log"; exit 1; }
  # Every new database is copied from template1: give it the T-SQL helpers, then create master.
  "$pgbin/psql" -q -h 127.0.0.1 -p "$pgport" -U postgres -d template1 -v ON_ERROR_STOP=1 -f "$here/SqlServer/setup.sql" > /dev/null || exit 1
  "$pgbin/psql" -q -h 127.0.0.1 -p "$pgport" -U postgres -d postgres -c 'CREATE DATABASE master' > /dev/null || exit 1
  dll="$here/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll"
  [ -f "$dll" ] || dotnet build "$here/SqlServer/SqlServerStandIn.csproj" -nologo -v q > /dev/null || exit 1
  nohup dotnet "$dll" "$port" "Host=127.0.0.1;Port=$pgport;Username=postgres" > "$state/listener.log" 2>&1 &
  echo $! > "$state/listener.pid"
  wait_port 127.0.0.1 "$port" 60 || { cat "$state/listener.log"; exit 1; }
  echo "SQL Server stand-in on 127.0.0.1,$port (PostgreSQL on 127.0.0.1:$pgport)"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
