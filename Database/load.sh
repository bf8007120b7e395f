#!/bin/sh
# Creates (drops and re-creates) the main "Cyrefen" database and loads schema.sql,
# procedures.sql and seed.sql into it with psql.
# Usage: Database/load.sh [database]      (default: cyrefen; the SQL Server stand-in lower-cases
#        the Initial Catalog). Connection: the usual libpq variables PGHOST, PGPORT, PGUSER,
#        PGPASSWORD; the role needs CREATEDB (e.g. run as the postgres user).
#        CYREFEN_OWNER=<role> makes that role own the database and its objects.
set -e
cd "$(dirname "$0")"
DB=${1:-cyrefen}

psql -X -q -v ON_ERROR_STOP=1 -v db="$DB" -v owner="${CYREFEN_OWNER:-$(psql -X -tA -d postgres -c 'select current_user')}" -d postgres <<'SQL'
SET client_min_messages = warning;
DROP DATABASE IF EXISTS :"db" WITH (FORCE);
CREATE DATABASE :"db" OWNER :"owner" ENCODING 'UTF8' TEMPLATE template0;
SQL

if [ -n "$CYREFEN_OWNER" ]; then
    ROLE="SET ROLE \"$CYREFEN_OWNER\";"
else
    ROLE=""
fi
{ echo "$ROLE"; cat schema.sql procedures.sql seed.sql; } | psql -X -q -v ON_ERROR_STOP=1 -1 -d "$DB" >/dev/null
echo "database $DB loaded"
