#!/usr/bin/env bash
# Starts the Analysis Services stand-in (stubs/AnalysisServices/Xmla) on 127.0.0.1:${XMLA_PORT:-8081}, serving the
# catalog files of ${XMLA_CATALOGS:-/tmp/miverix-olap} (a new folder gets the sample catalog Sales). Keeps one already running.
# Build, log (Xmla.log) and pid file (Xmla.pid) go to ${XMLA_RUN_DIR:-/tmp/xmla-standin}. Stop: kill "$(cat "$XMLA_RUN_DIR/Xmla.pid")"
set -euo pipefail
cd "$(dirname "$0")/.."
PORT=${XMLA_PORT:-8081} CATALOGS=${XMLA_CATALOGS:-/tmp/miverix-olap}
mkdir -p "$CATALOGS"
ls "$CATALOGS"/*.xml >/dev/null 2>&1 || cp stubs/AnalysisServices/sample/Sales.xml "$CATALOGS/"
bash scripts/start-standin.sh stubs/AnalysisServices/Xmla/Xmla.csproj "$PORT" "${XMLA_RUN_DIR:-/tmp/xmla-standin}" "$CATALOGS" "$PORT"
