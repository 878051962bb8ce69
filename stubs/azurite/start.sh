#!/usr/bin/env bash
# Starts the Azure Blob Storage stand-in (azurite's blob service, npm package azurite) in the
# background on 127.0.0.1 and waits until it answers. It keeps its data in memory, so a restart
# starts empty; it serves azurite's well-known development account (devstoreaccount1), which the
# program's StorageConnectionString "UseDevelopmentStorage=true" names.
# Settings: AZURITE_BLOB_PORT (10000).
set -euo pipefail
cd "$(dirname "$0")"
PORT="${AZURITE_BLOB_PORT:-10000}"
if [ ! -x node_modules/.bin/azurite-blob ]; then
  npm ci --no-audit --no-fund --loglevel=error >/dev/null
fi
answers() { curl -s -o /dev/null "http://127.0.0.1:${PORT}/devstoreaccount1?comp=list"; }
if answers; then
  echo "azurite blob stand-in already answers on http://127.0.0.1:${PORT}/"
  exit 0
fi
nohup node_modules/.bin/azurite-blob --blobHost 127.0.0.1 --blobPort "$PORT" --inMemoryPersistence \
  --disableTelemetry --silent >azurite.log 2>&1 &
echo $! >azurite.pid
for _ in $(seq 1 100); do
  if answers; then
    echo "azurite blob stand-in answers on http://127.0.0.1:${PORT}/ (pid $(cat azurite.pid))"
    exit 0
  fi
  sleep 0.2
done
echo "azurite blob stand-in did not start:" >&2
cat azurite.log >&2
exit 1
