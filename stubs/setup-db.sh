#!/usr/bin/env bash
# Stand-in database: installs PostgreSQL when it is missing, starts it, and creates the database
# bpm00200 anew from stubs/framework.sql and db/BPM00200.sql. Safe to run again.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
service postgresql start
psql() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -q "$@"; }
psql -c "ALTER USER postgres PASSWORD 'postgres'"
psql -c "DROP DATABASE IF EXISTS bpm00200 WITH (FORCE)"
psql -c "CREATE DATABASE bpm00200"
cat stubs/framework.sql db/BPM00200.sql | psql -d bpm00200
