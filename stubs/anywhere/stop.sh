#!/bin/sh
# Stand-in for NorleTra Anywhere: stops the server that start.sh started with its files in DIR.
# Usage: stop.sh DIR
DIR=${1:?folder}
[ -f "$DIR/anywhere.pid" ] || exit 0
PID=$(cat "$DIR/anywhere.pid")
kill "$PID" 2>/dev/null || exit 0
for i in $(seq 50); do
    kill -0 "$PID" 2>/dev/null || exit 0
    sleep 0.2
done
