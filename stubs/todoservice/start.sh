#!/usr/bin/env bash
# Starts the todo web service stand-in (server.js, see README.md) in the background on 127.0.0.1
# and waits until it answers. It uses Node's own modules only, so there is nothing to install.
# Settings (environment): TODOSERVICE_PORT (5710), TODOSERVICE_DATA (data.json),
# COSMOSDB_ENDPOINT, COSMOSDB_KEY, COSMOSDB_DATABASE (the Cosmos DB stand-in it asks for tokens).
set -euo pipefail
cd "$(dirname "$0")"
PORT="${TODOSERVICE_PORT:-5710}"
URL="http://127.0.0.1:$PORT/connect/info/status?comVer=0"
if curl -fs "$URL" >/dev/null 2>&1; then echo "todo service stand-in already answers on $PORT"; exit 0; fi
[ -f package.json ] && [ ! -d node_modules ] && npm install --no-audit --no-fund >/dev/null
nohup node server.js >"${TMPDIR:-/tmp}/todoservice-standin.log" 2>&1 &
echo $! >"${TMPDIR:-/tmp}/todoservice-standin.pid"
for _ in $(seq 1 50); do
  if curl -fs "$URL" >/dev/null 2>&1; then echo "todo service stand-in answers on $PORT"; exit 0; fi
  sleep 0.2
done
echo "todo service stand-in did not start; see ${TMPDIR:-/tmp}/todoservice-standin.log" >&2
exit 1
