#!/bin/sh
# Starts PostgreSQL on 127.0.0.1 (port $PGPORT, 55432 when unset), as the postgres user since initdb
# refuses root, and creates each database named on the command line anew from the clinic database
# stand-in, stubs/clinic-db/schema.sql (with KEEP=1, only those that do not exist yet).
set -e
port=${PGPORT:-55432}
data=${QUADENO_PGDATA:-/tmp/quadeno-pg}
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
as_pg() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$1"; else sh -c "$1"; fi; }
if ! "$bin/pg_isready" -q -h 127.0.0.1 -p "$port"; then
  mkdir -p "$data"
  [ "$(id -u)" = 0 ] && chown postgres "$data"
  [ -f "$data/PG_VERSION" ] || as_pg "'$bin/initdb' -D '$data' -A trust -U postgres >/dev/null"
  as_pg "'$bin/pg_ctl' -D '$data' -o '-h 127.0.0.1 -p $port -k /tmp' -l '$data/log' -w start >/dev/null"
fi
for db in "$@"; do
  if [ -n "$KEEP" ] && psql -h 127.0.0.1 -p "$port" -U postgres -d "$db" -c "" 2>/dev/null; then continue; fi
  PGOPTIONS="-c client_min_messages=warning" psql -q -h 127.0.0.1 -p "$port" -U postgres -d postgres -c "DROP DATABASE IF EXISTS \"$db\" WITH (FORCE)" -c "CREATE DATABASE \"$db\""
  PGOPTIONS="-c client_min_messages=warning" psql -q -h 127.0.0.1 -p "$port" -U postgres -d "$db" -v ON_ERROR_STOP=1 -f "$(dirname "$0")/clinic-db/schema.sql"
done
