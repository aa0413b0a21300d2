#!/usr/bin/env bash
# Installiert, was fehlt, startet ein Wegwerf-PostgreSQL auf 127.0.0.1 und legt die Datenbank
# NAME mit dem Schema an, wenn es sie noch nicht gibt (mit --neu immer frisch).
# Aufruf: scripts/datenbank.sh NAME [--neu]
set -euo pipefail
name=${1:?Datenbankname fehlt}
oben=$(cd "$(dirname "$0")/.." && pwd)
port=${PKTO_PGPORT:-55432}
daten=${PKTO_PGDATA:-/tmp/pkto-pg-$port}

fehlt=()
command -v mono >/dev/null || fehlt+=(mono-complete)
command -v xvfb-run >/dev/null || fehlt+=(xvfb)
command -v xauth >/dev/null || fehlt+=(xauth)
ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1 || fehlt+=(postgresql)
if [ ${#fehlt[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${fehlt[@]}" >/dev/null
fi

bin=$(dirname "$(ls /usr/lib/postgresql/*/bin/initdb | sort -V | tail -n 1)")
als_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

if [ ! -f "$daten/PG_VERSION" ]; then
  mkdir -p "$daten"
  [ "$(id -u)" = 0 ] && chown postgres "$daten"
  als_pg "$bin/initdb" -D "$daten" -U postgres --auth=trust -E UTF8 >/dev/null
fi
if ! als_pg "$bin/pg_ctl" -D "$daten" status >/dev/null 2>&1; then
  als_pg "$bin/pg_ctl" -D "$daten" -o "-p $port -k $daten -c listen_addresses=127.0.0.1" \
    -l "$daten/server.log" -w start >/dev/null
fi

sql() { PGOPTIONS="-c client_min_messages=warning" psql -X -q -h 127.0.0.1 -p "$port" -U postgres -v ON_ERROR_STOP=1 "$@"; }
if [ "${2:-}" = --neu ]; then
  sql -d postgres -c "DROP DATABASE IF EXISTS \"$name\" WITH (FORCE)"
fi
if [ -z "$(sql -d postgres -tAc "SELECT 1 FROM pg_database WHERE datname = '$name'")" ]; then
  sql -d postgres -c "CREATE DATABASE \"$name\""
  sql -d "$name" -f "$oben/PktoImport/sql/pkto_schema.sql"
fi
