#!/usr/bin/env bash
# pg.sh DIR PORT: brings up a PostgreSQL cluster in DIR on PORT (as the postgres user) with the
# database frmhandy made from db/schema.sql, unless it is already up. pg.sh stop DIR stops it.
set -e
bin=/usr/lib/postgresql/15/bin
here=$(cd "$(dirname "$0")/.." && pwd)
asPg() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/bash -c "$*"; else bash -c "$*"; fi; }
if [ "$1" = stop ]; then asPg "$bin/pg_ctl -D '$2' -m fast stop" >/dev/null 2>&1 || true; exit 0; fi
dir=$1; port=$2
mkdir -p "$dir"
[ "$(id -u)" = 0 ] && chown postgres "$dir"
[ -f "$dir/PG_VERSION" ] || asPg "$bin/initdb -D '$dir' -U postgres -A trust -E UTF8 --no-locale" >/dev/null
if ! asPg "$bin/pg_ctl -D '$dir' status" >/dev/null 2>&1; then
  asPg "$bin/pg_ctl -D '$dir' -o '-p $port -k /tmp -c listen_addresses=localhost' -l '$dir/server.log' -w start" >/dev/null
fi
psql="psql -h localhost -p $port -U postgres -v ON_ERROR_STOP=1 -q"
if ! $psql -d postgres -tAc "select 1 from pg_database where datname='frmhandy'" | grep -q 1; then
  $psql -d postgres -c "create database frmhandy"
  $psql -d frmhandy -f "$here/db/schema.sql"
fi
