#!/usr/bin/env bash
# Starts the stand-in of the ERP database: PostgreSQL 15 on localhost, role and database "fiskal"
# (password "fiskal"), with stubs/schema.sql. Running it twice does no harm.
set -e
pg_ctlcluster 15 main start &>/dev/null || pg_ctlcluster 15 main status >/dev/null
sql() { su postgres -c "psql -qtAc \"$1\""; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'fiskal'")" = 1 ] || sql "CREATE ROLE fiskal LOGIN PASSWORD 'fiskal'"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname = 'fiskal'")" = 1 ] || sql "CREATE DATABASE fiskal OWNER fiskal"
PGPASSWORD=fiskal PGOPTIONS=--client-min-messages=warning psql -h localhost -U fiskal -d fiskal -q -v ON_ERROR_STOP=1 -f "$(dirname "$0")/schema.sql"
