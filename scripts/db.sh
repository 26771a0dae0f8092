#!/usr/bin/env bash
# Starts the project's own PostgreSQL cluster on 127.0.0.1:5433 (data in .run/pgdata) and loads db/schema.sql and db/seed.sql afresh.
set -euo pipefail
cd "$(dirname "$0")/.."
PGBIN=/usr/lib/postgresql/15/bin
if [ ! -x $PGBIN/pg_ctl ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q postgresql
fi
RUN=$PWD/.run
mkdir -p "$RUN"
chown postgres "$RUN"
as_pg() { su postgres -s /bin/bash -c "$*"; }
[ -f "$RUN/pgdata/PG_VERSION" ] || as_pg "$PGBIN/initdb -D $RUN/pgdata -U postgres --auth=trust" >/dev/null
as_pg "$PGBIN/pg_ctl -D $RUN/pgdata status" >/dev/null ||
    as_pg "$PGBIN/pg_ctl -D $RUN/pgdata -w -l $RUN/postgres.log -o '-p 5433 -k $RUN -c listen_addresses=127.0.0.1' start" >/dev/null
PSQL="psql -h 127.0.0.1 -p 5433 -U postgres -v ON_ERROR_STOP=1 -q"
$PSQL -d postgres -c "DROP DATABASE IF EXISTS verbalorder WITH (FORCE)" -c "CREATE DATABASE verbalorder"
$PSQL -d verbalorder -f db/schema.sql -f db/seed.sql
echo "PostgreSQL on 127.0.0.1:5433, database verbalorder loaded with db/schema.sql and db/seed.sql"
