#!/bin/bash
# Starts and stops what stands in for the company's SQL Server: PostgreSQL (its own cluster) and the
# SQL Server stand-in (stubs/SqlServer, built beforehand) in front of it.
#   bash stubs/services.sh start        cluster, role sa, database cdn_demo when missing; the stand-in
#   bash stubs/services.sh reset-demo   cdn_demo made anew (functions.sql, then stubs/demo/*.sql)
#   bash stubs/services.sh stop
# Settings: JK_PG_DATA (/tmp/jk_pg), JK_PG_PORT (5433), JK_SQL_PORT (1433).
set -euo pipefail
STUBS="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
PGDATA="${JK_PG_DATA:-/tmp/jk_pg}"
export JK_PG_PORT="${JK_PG_PORT:-5433}" JK_SQL_PORT="${JK_SQL_PORT:-1433}"
PGBIN="$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)"
STANDIN="$STUBS/SqlServer/bin/Debug/net48/SqlServerStandIn.exe"
PIDFILE=/tmp/jk_sqlserver_$JK_SQL_PORT.pid
LOG=/tmp/jk_sqlserver_$JK_SQL_PORT.log

# PostgreSQL runs as user postgres when this script runs as root.
jako_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
psql_() { PGOPTIONS="-c client_min_messages=warning" jako_pg "$PGBIN/psql" -h "$PGDATA" -p "$JK_PG_PORT" -X -q -v ON_ERROR_STOP=1 "$@"; }
nasluchuje() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

baza_demo() {
  psql_ -U postgres -d postgres -c "CREATE DATABASE cdn_demo OWNER sa TEMPLATE template0 ENCODING 'UTF8'"
  psql_ -U postgres -d postgres -c "ALTER DATABASE cdn_demo SET search_path = dbo, cdn, public"
  for f in "$STUBS/SqlServer/functions.sql" $(ls "$STUBS"/demo/*.sql 2>/dev/null | sort); do
    psql_ -U sa -d cdn_demo < "$f"
  done
}

start() {
  if [ ! -f "$PGDATA/PG_VERSION" ]; then
    mkdir -p "$PGDATA"
    [ "$(id -u)" = 0 ] && chown postgres: "$PGDATA"
    chmod 700 "$PGDATA"
    jako_pg "$PGBIN/initdb" -D "$PGDATA" -U postgres -E UTF8 --locale=C.UTF-8 --auth-local=trust --auth-host=scram-sha-256 >/dev/null
    cat >> "$PGDATA/postgresql.conf" <<EOF
listen_addresses = '127.0.0.1'
port = $JK_PG_PORT
unix_socket_directories = '$PGDATA'
EOF
  fi
  if ! jako_pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null 2>&1; then
    jako_pg "$PGBIN/pg_ctl" -D "$PGDATA" -l "$PGDATA/server.log" -w -o "-p $JK_PG_PORT" start >/dev/null
  fi
  if [ -z "$(psql_ -U postgres -d postgres -tAc "SELECT 1 FROM pg_roles WHERE rolname = 'sa'")" ]; then
    psql_ -U postgres -d postgres -c "CREATE ROLE sa SUPERUSER LOGIN PASSWORD 'demo'"
  fi
  if [ -z "$(psql_ -U postgres -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'cdn_demo'")" ]; then
    baza_demo
  fi
  if ! nasluchuje "$JK_SQL_PORT"; then
    nohup mono "$STANDIN" > "$LOG" 2>&1 &
    echo $! > "$PIDFILE"
    for _ in $(seq 1 150); do
      nasluchuje "$JK_SQL_PORT" && break
      kill -0 "$(cat "$PIDFILE")" 2>/dev/null || { cat "$LOG" >&2; exit 1; }
      sleep 0.2
    done
    nasluchuje "$JK_SQL_PORT" || { echo "SQL Server stand-in did not start: $LOG" >&2; exit 1; }
  fi
}

case "${1:-}" in
  start) start ;;
  reset-demo)
    start
    psql_ -U postgres -d postgres -c "DROP DATABASE IF EXISTS cdn_demo WITH (FORCE)"
    baza_demo ;;
  stop)
    if [ -f "$PIDFILE" ]; then kill "$(cat "$PIDFILE")" 2>/dev/null || true; rm -f "$PIDFILE"; fi
    if [ -f "$PGDATA/PG_VERSION" ]; then jako_pg "$PGBIN/pg_ctl" -D "$PGDATA" -m fast stop >/dev/null 2>&1 || true; fi ;;
  *) echo "usage: $0 start|reset-demo|stop" >&2; exit 2 ;;
esac
