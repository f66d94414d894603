#!/usr/bin/env bash
# Stand-in for the hotel's SQL Server: starts Debian's PostgreSQL as the postgres user, with its
# data in a temporary folder, on a loopback port (PGPORT, default 54329), unless it already runs
# there; then creates the database "hotel" anew, empty, with the T-SQL compatibility script
# tsql.sql and the schema src/Syncer/schema.sql.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${PGPORT:-54329}
data=/tmp/backend-pg-$port
bin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
if ! "$bin/pg_isready" -q -h 127.0.0.1 -p "$port"; then
  rm -rf "$data"
  mkdir -p "$data"
  chown postgres "$data"
  runuser -u postgres -- "$bin/initdb" -D "$data" -A trust -E UTF8 --locale=C >/dev/null
  runuser -u postgres -- "$bin/pg_ctl" -D "$data" -l "$data/server.log" -w \
    -o "-p $port -k $data -c listen_addresses=127.0.0.1" start >/dev/null
fi
psql=(env PGOPTIONS=-cclient_min_messages=warning psql -h 127.0.0.1 -p "$port" -U postgres -v ON_ERROR_STOP=1 -q)
"${psql[@]}" -d postgres -c "DROP DATABASE IF EXISTS hotel WITH (FORCE)" -c "CREATE DATABASE hotel"
"${psql[@]}" -d hotel -f "$here/tsql.sql" -f "$here/../../src/Syncer/schema.sql"
echo "PostgreSQL on 127.0.0.1:$port, database hotel"
