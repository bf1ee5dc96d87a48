#!/usr/bin/env bash
# Starts the program with the stand-ins of stubs/: the SQL Server stand-in on the destination
# database (made from sql/Destination.sql on first start) on port 14330, and the text-folder
# stand-in on the source folder given on port 14331 - the ports the settings in src/app.config name.
# Usage: stubs/start.sh SOURCE_FOLDER [DESTINATION_DATABASE_FILE]   (default: Records.db at the top)
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
source=$(cd "${1:?usage: stubs/start.sh SOURCE_FOLDER [DESTINATION_DATABASE_FILE]}" && pwd)
database=$(realpath -m "${2:-$root/Records.db}")
dotnet build "$root/PrivaRia.sln" -c Release -nologo -v quiet
server="$root/stubs/SqlServer/bin/Release/net10.0/SqlServer.dll"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
dotnet "$server" --port 14330 --database "$database" --schema "$root/sql/Destination.sql" &
dotnet "$server" --port 14331 --folder "$source" &
for port in 14330 14331; do
  until (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; do sleep 0.2; done
done
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a)
cd "$root"
MONO_IOMAP=all "${display[@]}" mono "$root/src/bin/Release/net48/PrivaRia.exe"
