#!/usr/bin/env bash
# Starts the web application: the databases (scripts/start-db.sh), then mono-fastcgi-server4 serving Web/
# behind nginx on 127.0.0.1:${HTTP_PORT:-8080}. Build first (dotnet build MIVERIX.slnx).
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD/Web RUN=${RUN_DIR:-/tmp/miverix-site}
HTTP_PORT=${HTTP_PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
mkdir -p "$RUN"
bash scripts/start-db.sh
# the main database is loaded once, on a machine that does not have it yet
su postgres -c "psql -XtAc \"select 1 from pg_database where datname='cyrefen'\"" | grep -q 1 || su postgres -c "sh Database/load.sh"
export MONO_IOMAP=all COMPUTERNAME="${COMPUTERNAME:-$(hostname)}"
[ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
nohup fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:"$FCGI_PORT" >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
sed -e "s|@ROOT@|$ROOT|; s|@RUN@|$RUN|g; s|@HTTP_PORT@|$HTTP_PORT|; s|@FCGI_PORT@|$FCGI_PORT|" scripts/nginx.conf >"$RUN/nginx.conf"
[ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
nginx -c "$RUN/nginx.conf"
for i in $(seq 1 60); do
  case "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$HTTP_PORT/Default.aspx")" in 2*|3*) break;; esac
  sleep 1
done
echo "site: http://127.0.0.1:$HTTP_PORT/"
