#!/usr/bin/env bash
# Builds, serves the site on a free local port as serve.sh does, runs tests/ against it, stops it.
set -e
cd "$(dirname "$0")"
dotnet build src
export PORT=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
export SITE_URL=http://127.0.0.1:$PORT/processes.axd
./serve.sh &
trap "kill $!" EXIT
for i in $(seq 60); do curl -sf "$SITE_URL" > /dev/null && break; sleep 1; done
dotnet test tests
