#!/usr/bin/env bash
# Starts the Cosmos DB stand-in (server.js) in the background on 127.0.0.1 and waits until it answers.
# Settings: COSMOS_PORT (8081), COSMOS_KEY (base64 master key), COSMOS_DATABASES ("todo.service").
set -euo pipefail
cd "$(dirname "$0")"
PORT="${COSMOS_PORT:-8081}"
if [ ! -d node_modules/@vercel/cosmosdb-server ]; then
  npm ci --no-audit --no-fund --loglevel=error >/dev/null
fi
if curl -ks -o /dev/null "https://127.0.0.1:${PORT}/"; then
  echo "cosmosdb stand-in already answers on https://127.0.0.1:${PORT}/"
  exit 0
fi
nohup node server.js >cosmosdb.log 2>&1 &
echo $! >cosmosdb.pid
for _ in $(seq 1 100); do
  if curl -ks -o /dev/null "https://127.0.0.1:${PORT}/"; then
    echo "cosmosdb stand-in answers on https://127.0.0.1:${PORT}/ (pid $(cat cosmosdb.pid))"
    exit 0
  fi
  sleep 0.2
done
echo "cosmosdb stand-in did not start:" >&2
cat cosmosdb.log >&2
exit 1
