#!/bin/sh
# Replacement for Cloudant: starts launcher.js (pouchdb-server's express-pouchdb, in memory) in
# the background on 127.0.0.1:PORT, letting in only Basic auth with KEY:PASSWORD, writes its pid
# to DIR/cloudant.pid and its output to DIR/cloudant.log, runs setup.sh for site EID and returns
# once that is done. Needs `npm ci --omit=optional --ignore-scripts` run in this folder first.
# Usage: start.sh PORT KEY PASSWORD EID DIR      Stop it with stop.sh DIR.
# The service's Cloudant URL is then http://127.0.0.1:PORT.
set -e
PORT=${1:?port}
KEY=${2:?key}
PASSWORD=${3:?password}
EID=${4:?eid}
DIR=${5:?folder}
HERE=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$DIR"
node "$HERE/launcher.js" "$PORT" "$KEY" "$PASSWORD" < /dev/null > "$DIR/cloudant.log" 2>&1 &
echo $! > "$DIR/cloudant.pid"
for i in $(seq 50); do
    if curl -s -f -o /dev/null -u "$KEY:$PASSWORD" "http://127.0.0.1:$PORT/"; then
        exec sh "$HERE/setup.sh" "http://127.0.0.1:$PORT" "$KEY" "$PASSWORD" "$EID"
    fi
    kill -0 "$(cat "$DIR/cloudant.pid")" 2>/dev/null || break
    sleep 0.2
done
echo "the Cloudant replacement did not answer on 127.0.0.1:$PORT (see $DIR/cloudant.log)" >&2
exit 1
