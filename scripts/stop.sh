#!/usr/bin/env bash
# Stops the web host that scripts/start.sh started; with "all", the database cluster too.
cd "$(dirname "$0")/.."
[ -f .run/nginx.pid ] && nginx -p "$PWD/" -c host/nginx.conf -s stop 2>/dev/null
[ -f .run/mono.pid ] && kill "$(cat .run/mono.pid)" 2>/dev/null && rm -f .run/mono.pid
[ "${1:-}" = all ] && [ -f .run/pgdata/postmaster.pid ] && su postgres -s /bin/bash -c "/usr/lib/postgresql/15/bin/pg_ctl -D $PWD/.run/pgdata -m fast stop" >/dev/null
exit 0
