#!/usr/bin/env bash
# Starts the web application: the databases (scripts/start-db.sh), the XMLA stand-in (scripts/start-olap.sh), the map tile stand-in, then
# mono-fastcgi-server4 serving Web/ (with http_proxy set to the tile stand-in: tile requests go there, loopback ones bypass it)
# behind nginx on 127.0.0.1:${HTTP_PORT:-8080}. Build first (dotnet build MIVERIX.slnx).
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD/Web RUN=${RUN_DIR:-/tmp/miverix-site}
HTTP_PORT=${HTTP_PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
# the run folder, and the folder that web.config names for the mail the site sends (published reports)
mkdir -p "$RUN" /tmp/miverix-mail
RUN_DIR= bash scripts/start-db.sh
bash scripts/start-olap.sh
# the map tile stand-in (stubs/Tiles) on 127.0.0.1:${TILES_PORT:-8082}, kept if running; the site reaches it as its HTTP proxy
TILES_PORT=${TILES_PORT:-8082}
bash scripts/start-standin.sh stubs/Tiles/Tiles.csproj "$TILES_PORT" /tmp/tiles-standin "$TILES_PORT"
# the main database is loaded once, on a machine that does not have it yet
su postgres -c "psql -XtAc \"select 1 from pg_database where datname='cyrefen'\"" | grep -q 1 || su postgres -c "sh Database/load.sh"
export MONO_IOMAP=all COMPUTERNAME="${COMPUTERNAME:-$(hostname)}"
if [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null; then
  while kill -0 "$(cat "$RUN/fastcgi.pid")" 2>/dev/null; do sleep 1; done
fi
# its own ASP.NET build folder, apart from other copies of the site; bin/ on the native library path: ASP.NET runs
# shadow copies of the bin assemblies, and ADOMD.NET's native shim (libkernel32shim.so) is found from there by that path
mkdir -p "$RUN/tmp"
http_proxy=http://127.0.0.1:$TILES_PORT TMPDIR="$RUN/tmp" LD_LIBRARY_PATH="$ROOT/bin" nohup fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:"$FCGI_PORT" >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
sed -e "s|@ROOT@|$ROOT|; s|@RUN@|$RUN|g; s|@HTTP_PORT@|$HTTP_PORT|; s|@FCGI_PORT@|$FCGI_PORT|" scripts/nginx.conf >"$RUN/nginx.conf"
[ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
nginx -c "$RUN/nginx.conf"
for i in $(seq 1 60); do
  case "$(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$HTTP_PORT/Default.aspx")" in 2*|3*) break;; esac
  sleep 1
done
echo "site: http://127.0.0.1:$HTTP_PORT/"
