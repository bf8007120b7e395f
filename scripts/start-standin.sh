#!/usr/bin/env bash
# Starts one of the net10.0 stand-ins of stubs/ in the background, unless something already answers on its port:
#   start-standin.sh <project .csproj> <port> <run folder> [the program's arguments]
# Build output, log (<Name>.log) and pid file (<Name>.pid) go to the run folder; waits until the port answers.
set -euo pipefail
PROJECT=$1 PORT=$2 RUN=$3; shift 3
NAME=$(basename "$PROJECT" .csproj)
answers() { (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; }
if answers; then
  echo "$NAME stand-in already running on $PORT"; exit 0
fi
mkdir -p "$RUN"
dotnet publish "$PROJECT" -c Release -o "$RUN/$NAME" --nologo -v q >"$RUN/$NAME-build.log" 2>&1 \
  || { cat "$RUN/$NAME-build.log"; exit 1; }
nohup dotnet "$RUN/$NAME/$NAME.dll" "$@" >"$RUN/$NAME.log" 2>&1 &
echo $! >"$RUN/$NAME.pid"
for i in $(seq 60); do
  answers && { echo "$NAME stand-in on 127.0.0.1:$PORT"; exit 0; }
  kill -0 "$(cat "$RUN/$NAME.pid")" 2>/dev/null || break
  sleep 1
done
echo "$NAME stand-in did not start:"; cat "$RUN/$NAME.log"; exit 1
