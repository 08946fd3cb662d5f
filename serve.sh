#!/usr/bin/env bash
# Serves src/ on 127.0.0.1:PORT (default 8080): nginx in front of fastcgi-mono-server4.
# Build first with: dotnet build src
set -e
cd "$(dirname "$0")"
port=${PORT:-8080}
run=$(mktemp -d)
sed -e "s|@PORT@|$port|g; s|@RUN@|$run|g" nginx.conf > "$run/nginx.conf"
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=unix --filename="$run/fastcgi.sock" &
nginx -c "$run/nginx.conf" &
echo "http://127.0.0.1:$port/processes.axd"
wait -n
