#!/bin/bash
# Starts the database side: PostgreSQL 15 (Debian's cluster 15/main, through pg_ctlcluster)
# and the SQL Server stand-in (stubs/SqlServer) in front of it, then waits until both answer.
#
# Environment (defaults in brackets):
#   PGHOST [127.0.0.1] PGPORT [5432]  PostgreSQL address the stand-in connects to
#   PGUSER [postgres] PGPASSWORD [postgres]  PostgreSQL login of the stand-in (the password is set here)
#   SQLSERVER_PORT [1433]  port of the SQL Server stand-in (127.0.0.1)
#   RUN_DIR [/tmp/sqlserver-standin]  where the stand-in's build, log (sqlserver.log) and pid file (sqlserver.pid) go
# Run as root (it installs and starts PostgreSQL). Stop: kill "$(cat "$RUN_DIR/sqlserver.pid")"; pg_ctlcluster 15 main stop
set -euo pipefail

ROOT="$(cd "$(dirname "$0")/.." && pwd)"
export PGHOST="${PGHOST:-127.0.0.1}" PGPORT="${PGPORT:-5432}" PGUSER="${PGUSER:-postgres}" PGPASSWORD="${PGPASSWORD:-postgres}"
export SQLSERVER_PORT="${SQLSERVER_PORT:-1433}"
RUN_DIR="${RUN_DIR:-/tmp/sqlserver-standin}"
mkdir -p "$RUN_DIR"

# 1. PostgreSQL 15 from Debian
if [ ! -x /usr/lib/postgresql/15/bin/postgres ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q postgresql
fi
if ! pg_lsclusters -h | grep -q '^15 *main'; then
    pg_createcluster 15 main
fi
if [ "$PGPORT" != "$(pg_lsclusters -h | awk '$1==15 && $2=="main" {print $3}')" ]; then
    pg_conftool 15 main set port "$PGPORT"
    pg_ctlcluster 15 main stop 2>/dev/null || true
fi
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
# su keeps PGHOST and PGPASSWORD: the postgres user's psql goes to the socket (peer authentication), as a new cluster has it
LOCAL_PSQL="psql -h /var/run/postgresql -p $PGPORT -U postgres -d postgres -qX -v ON_ERROR_STOP=1"
for i in $(seq 60); do
    su postgres -c "$LOCAL_PSQL -Atc 'select 1'" >/dev/null 2>&1 && break
    sleep 1
done
# The stand-in logs in over TCP with a password (pg_hba: scram-sha-256 for 127.0.0.1).
su postgres -c "$LOCAL_PSQL -v role=\"\$PGUSER\" -v pw=\"\$PGPASSWORD\"" <<'SQL'
SELECT format('CREATE ROLE %I LOGIN SUPERUSER', :'role') WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = :'role') \gexec
ALTER ROLE :"role" PASSWORD :'pw';
SQL

# 2. The SQL Server stand-in
if [ -f "$RUN_DIR/sqlserver.pid" ] && kill -0 "$(cat "$RUN_DIR/sqlserver.pid")" 2>/dev/null; then
    echo "PostgreSQL on $PGPORT, SQL Server stand-in already running on $SQLSERVER_PORT (pid $(cat "$RUN_DIR/sqlserver.pid"))"
    exit 0
fi
dotnet publish "$ROOT/stubs/SqlServer/SqlServer.csproj" -c Release -o "$RUN_DIR/sqlserver" --nologo -v q >"$RUN_DIR/sqlserver-build.log" 2>&1 \
    || { cat "$RUN_DIR/sqlserver-build.log"; exit 1; }
nohup dotnet "$RUN_DIR/sqlserver/SqlServer.dll" "$SQLSERVER_PORT" >"$RUN_DIR/sqlserver.log" 2>&1 &
echo $! >"$RUN_DIR/sqlserver.pid"
for i in $(seq 60); do
    grep -q "^SQL Server stand-in on" "$RUN_DIR/sqlserver.log" && (exec 3<>"/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null && { echo "PostgreSQL on $PGPORT, SQL Server stand-in on $SQLSERVER_PORT (pid $(cat "$RUN_DIR/sqlserver.pid"), log $RUN_DIR/sqlserver.log)"; exit 0; }
    kill -0 "$(cat "$RUN_DIR/sqlserver.pid")" 2>/dev/null || break
    sleep 1
done
echo "SQL Server stand-in did not start:"; cat "$RUN_DIR/sqlserver.log"; exit 1
