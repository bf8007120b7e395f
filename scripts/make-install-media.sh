#!/bin/bash
# Builds install media for BISUP (the installer wizard) in a folder, as frmInstallation reads it: the fixed part
# (scripts, tests/BISUP.Tests/Media, see its README) and, made here, the Cyrefen database as a .bak (a pg_dump of the
# site's database), the DWH database as a .bak (Database/dwh with the DWH jobs' procedures), the OLAP database as an
# .abf (the Analysis Services stand-in's sample catalog), the ETL files (TimeKeeperApp, built) and the web files (Web/).
# Also creates the TK database that the wizard's first SQL page expects to exist, when it is missing.
#   bash scripts/make-install-media.sh <folder> [TK database, default TKSQL]
# The installer deletes the media's folders when it has run: build them again for another run.
# PostgreSQL login as scripts/start-db.sh sets it: PGHOST [127.0.0.1] PGPORT [5432] PGUSER [postgres] PGPASSWORD [postgres].
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
DIR="${1:?usage: make-install-media.sh <folder> [TK database]}"
TK="$(echo "${2:-TKSQL}" | tr '[:upper:]' '[:lower:]')"
export PGOPTIONS="${PGOPTIONS:---client-min-messages=warning}" PGHOST="${PGHOST:-127.0.0.1}" PGPORT="${PGPORT:-5432}" PGUSER="${PGUSER:-postgres}" PGPASSWORD="${PGPASSWORD:-postgres}"
APP="$ROOT/TimeKeeperApp/bin/Debug/net48"
[ -f "$APP/TimeKeeperApp.exe" ] || { echo "build TimeKeeperApp first (dotnet build MIVERIX.slnx)"; exit 1; }

mkdir -p "$DIR"
cp -r "$ROOT/tests/BISUP.Tests/Media/Scripts" "$DIR/"
mkdir -p "$DIR/Scripts/Installation/DWH_Jobs" "$DIR/Cyrefen" "$DIR/DWH/DWH_ENGLISH" "$DIR/OLAP/OLAP_2005" "$DIR/ETL/ETL_2008/ETL/Debug" "$DIR/Web/Cyrefen"
# Cyrefen (the wizard's default name TIMEKEEPER_ANALYTICS): the site's database, without this computer's registration row
pg_dump -Fc --exclude-table-data=registration -f "$DIR/Cyrefen/TIMEKEEPER_ANALYTICS.bak" cyrefen
# DWH (TimeKeeperBI_DWH)
psql -qd postgres -c "DROP DATABASE IF EXISTS bisup_media_dwh WITH (FORCE)" -c "CREATE DATABASE bisup_media_dwh"
psql -q -v ON_ERROR_STOP=1 -d bisup_media_dwh -f "$ROOT/Database/dwh/dwh.sql" -f "$ROOT/tests/BISUP.Tests/Media/DWH_Jobs.sql" >/dev/null
pg_dump -Fc -f "$DIR/DWH/DWH_ENGLISH/TimeKeeperBI_DWH.bak" bisup_media_dwh
psql -qd postgres -c "DROP DATABASE bisup_media_dwh"
# OLAP (TimeKeeperBI_UDM)
cp "$ROOT/stubs/AnalysisServices/sample/Sales.xml" "$DIR/OLAP/OLAP_2005/TimeKeeperBI_UDM.abf"
# ETL: TimeKeeperApp, named as the installer looks for its configuration (TimekeeperApp.exe.config)
for f in "$APP"/*; do cp "$f" "$DIR/ETL/ETL_2008/ETL/Debug/$(basename "$f" | sed 's/TimeKeeperApp/TimekeeperApp/')"; done
# the web site
cp -r "$ROOT/Web/." "$DIR/Web/Cyrefen/" && rm -rf "$DIR/Web/Cyrefen/obj"
# the TK database
psql -qXd postgres -v ON_ERROR_STOP=1 -v db="$TK" <<'SQL'
SELECT format('CREATE DATABASE %I', :'db') WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = :'db') \gexec
SQL
echo "install media in $DIR; TK database $TK"
