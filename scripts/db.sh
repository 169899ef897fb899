#!/usr/bin/env bash
# Starts a PostgreSQL server on localhost:5433 (data in a temporary folder, owned by the postgres
# user) unless one already answers there, then creates the database obtenia afresh from sql/schema.sql.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v initdb >/dev/null && ! ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1; then
  apt-get update && apt-get install -y postgresql
fi
PATH=$PATH:$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
if ! pg_isready -q -h localhost -p 5433; then
  data=$(mktemp -d /tmp/obtenia-pgdata.XXXXXX)
  chown postgres: "$data"
  (cd / && runuser -u postgres -- initdb -D "$data" -A trust -U postgres >/dev/null)
  (cd / && runuser -u postgres -- pg_ctl -D "$data" -l "$data/server.log" -w \
    -o "-c listen_addresses=localhost -p 5433 -k $data" start >/dev/null)
fi
PGOPTIONS="-c client_min_messages=warning" psql -q -h localhost -p 5433 -U postgres -c 'DROP DATABASE IF EXISTS obtenia' -c 'CREATE DATABASE obtenia'
psql -q -h localhost -p 5433 -U postgres -d obtenia -v ON_ERROR_STOP=1 -f sql/schema.sql
echo "PostgreSQL ready on localhost:5433, database obtenia"
