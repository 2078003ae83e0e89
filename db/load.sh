#!/bin/bash
# Usage: db/load.sh DBNAME
# Drops and creates database DBNAME on 127.0.0.1 as user ap220 (password ap220), then loads
# schema.sql and seed.sql. PostgreSQL must be running and role ap220 (CREATEDB) must exist.
set -euo pipefail
DB="${1:?usage: $0 DBNAME}"
DIR="$(cd "$(dirname "$0")" && pwd)"
export PGHOST=127.0.0.1 PGPORT=5432 PGUSER=ap220 PGPASSWORD=ap220 PGOPTIONS='-c client_min_messages=warning'
dropdb --if-exists --force "$DB"
createdb -E UTF8 -T template0 "$DB"
psql -q -v ON_ERROR_STOP=1 -d "$DB" -f "$DIR/schema.sql"
psql -q -v ON_ERROR_STOP=1 -d "$DB" -f "$DIR/seed.sql"
