#!/usr/bin/env bash
# Starts the Analysis Services stand-in (stubs/AnalysisServices/Xmla) on 127.0.0.1:${XMLA_PORT:-8081}, serving the
# catalog files of ${XMLA_CATALOGS:-/tmp/miverix-olap} (a new folder gets the sample catalog Sales). Keeps one already running.
# Build, log (xmla.log) and pid file (xmla.pid) go to ${XMLA_RUN_DIR:-/tmp/xmla-standin}. Stop: kill "$(cat "$XMLA_RUN_DIR/xmla.pid")"
set -euo pipefail
cd "$(dirname "$0")/.."
PORT=${XMLA_PORT:-8081} CATALOGS=${XMLA_CATALOGS:-/tmp/miverix-olap} RUN=${XMLA_RUN_DIR:-/tmp/xmla-standin}
mkdir -p "$RUN" "$CATALOGS"
ls "$CATALOGS"/*.xml >/dev/null 2>&1 || cp stubs/AnalysisServices/sample/Sales.xml "$CATALOGS/"
if (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; then
  echo "XMLA stand-in already running on $PORT"; exit 0
fi
dotnet publish stubs/AnalysisServices/Xmla/Xmla.csproj -c Release -o "$RUN/xmla" --nologo -v q >"$RUN/xmla-build.log" 2>&1 \
  || { cat "$RUN/xmla-build.log"; exit 1; }
nohup dotnet "$RUN/xmla/Xmla.dll" "$CATALOGS" "$PORT" >"$RUN/xmla.log" 2>&1 &
echo $! >"$RUN/xmla.pid"
for i in $(seq 60); do
  (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && { echo "XMLA stand-in on http://127.0.0.1:$PORT/olap/msmdpump.dll serving $CATALOGS"; exit 0; }
  kill -0 "$(cat "$RUN/xmla.pid")" 2>/dev/null || break
  sleep 1
done
echo "XMLA stand-in did not start:"; cat "$RUN/xmla.log"; exit 1
