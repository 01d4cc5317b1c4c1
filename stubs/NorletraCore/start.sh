#!/bin/sh
# Stand-in for the NorletraCore API (the site's datastore server): starts the built stand-in.
# Builds nothing (dotnet build stubs/NorletraCore/NorletraCore.csproj first). Run it from the
# directory the service runs in: it writes the service's connection settings file below it.
# Arguments pass through: --port N (0 = free port) --user U --password P --partner ID
# --seed FILE --set "<Setting>=value". Prints "NorletraCore stand-in ready on URL" when serving.
here=$(cd "$(dirname "$0")" && pwd)
exec mono "$here/bin/Debug/net48/NorletraCore.exe" --seed "$here/seed.json" "$@"
