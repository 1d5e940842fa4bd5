#!/usr/bin/env bash
# Stand-in for the Jiwa accounting database: creates (or brings up to date) a PostgreSQL database
# for the SQL Server stand-in with Database/Create.sql (schema dbo, T-SQL helpers) and Jiwa.sql.
# Usage: stubs/Jiwa/create.sh [DBNAME]   (default Jiwa); PG* variables as for Database/create.sh.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${1:-Jiwa}
export PGHOST=${PGHOST:-127.0.0.1} PGUSER=${PGUSER:-postgres} PGPASSWORD=${PGPASSWORD:-postgres} PGOPTIONS="-c client_min_messages=warning"
psql -qtAc "SELECT 1 FROM pg_database WHERE datname = '$db'" postgres | grep -q 1 || psql -qc "CREATE DATABASE \"$db\"" postgres
for f in "$here"/../../Database/Create.sql "$here"/Jiwa.sql; do
  psql -q -v ON_ERROR_STOP=1 -d "$db" -f "$f"
done
