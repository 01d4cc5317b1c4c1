#!/bin/sh
# Starts the service "NorleTra Evac Feeder Service" (PeltaRix.exe) under mono-service, with the
# NorletraCore API stand-in from stubs/ that it connects to. Everything runs in ./run: the stand-in
# writes the connection settings file there, and the service's EventLog entries are files under
# run/eventlog/Application. Stop with: kill $(cat run/core.pid) $(cat run/service.lock)
set -e
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/BackEnd.sln" -v q -nologo
mkdir -p "$root/run" && cd "$root/run"
sh "$root/stubs/NorletraCore/start.sh" --port "${CORE_PORT:-8740}" > core.out 2>&1 &
echo $! > core.pid
until grep -q "ready on" core.out; do sleep 0.2; done
cat core.out
MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$root/run/eventlog" \
  mono-service --no-daemon -l:"$root/run/service.lock" "$root/PeltaRix/src/bin/Debug/net48/PeltaRix.exe" &
echo "Service started; its EventLog entries: $root/run/eventlog/Application/*.log"
wait
