#!/usr/bin/env bash
# Creates (or brings up to date) the product's database on the local PostgreSQL for the SQL
# Server stand-in: Create.sql first (schema dbo and the T-SQL helper functions), then every
# Database/NN_*.sql in order. Usage: Database/create.sh [DBNAME]   (default RENVATEC)
# PGHOST/PGUSER/PGPASSWORD default to the local server as postgres/postgres.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${1:-RENVATEC}
export PGHOST=${PGHOST:-127.0.0.1} PGUSER=${PGUSER:-postgres} PGPASSWORD=${PGPASSWORD:-postgres} PGOPTIONS="-c client_min_messages=warning"
psql -qtAc "SELECT 1 FROM pg_database WHERE datname = '$db'" postgres | grep -q 1 || psql -qc "CREATE DATABASE \"$db\"" postgres
for f in "$here"/Create.sql "$here"/[0-9][0-9]_*.sql; do
  psql -q -v ON_ERROR_STOP=1 -d "$db" -f "$f"
done
