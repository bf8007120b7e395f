#!/bin/bash
# Creates the DWH ("REP") database that TimeKeeperApp reads (default TimeKeeperBI_DWH, as PostgreSQL
# database timekeeperbi_dwh: the SQL Server stand-in lower-cases Initial Catalog) if missing, and
# loads dwh.sql into it (again on every run: it is safe to repeat).
#   bash Database/dwh/load.sh [database]
# PostgreSQL login as scripts/start-db.sh sets it: PGHOST [127.0.0.1] PGPORT [5432] PGUSER [postgres] PGPASSWORD [postgres].
set -euo pipefail
DIR="$(cd "$(dirname "$0")" && pwd)"
DB="$(echo "${1:-TimeKeeperBI_DWH}" | tr '[:upper:]' '[:lower:]')"
export PGHOST="${PGHOST:-127.0.0.1}" PGPORT="${PGPORT:-5432}" PGUSER="${PGUSER:-postgres}" PGPASSWORD="${PGPASSWORD:-postgres}"
psql -d postgres -qX -v ON_ERROR_STOP=1 -v db="$DB" <<'SQL'
SELECT format('CREATE DATABASE %I', :'db') WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = :'db') \gexec
SQL
psql -d "$DB" -q -v ON_ERROR_STOP=1 -f "$DIR/dwh.sql"
echo "DWH database $DB loaded"
