#!/usr/bin/env bash
# Starts the SQL Server stand-in (a test/run stand-in, see Program.cs) in the background on 127.0.0.1:PORT
# and waits until the port answers. Databases are made from database/schema.sql (+ SEED_FILE) on first login, the
# ISA speed-limit database "isa" from isa.sql.
# Usage: stubs/SqlServer/start.sh PORT [DATA_DIR] [SEED_FILE]   (log and pid file go to DATA_DIR)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${1:?usage: start.sh PORT [DATA_DIR] [SEED_FILE]}"
data="${2:-$here/../../run/sqlserver}"
seed="${3:-}"
dll="$here/bin/out/SqlServerStandIn.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.cs' -o -name '*.csproj' \) -newer "$dll")" ]; then
  dotnet build "$here/SqlServer.csproj" -c Release -o "$here/bin/out" -nologo -v q >&2
fi
if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "port $port is already in use" >&2; exit 1; fi
mkdir -p "$data"
nohup dotnet "$dll" --port "$port" --data "$data" --schema "$here/../../database/schema.sql" --db isa="$here/isa.sql" ${seed:+--seed "$seed"} >"$data/standin.log" 2>&1 &
echo $! >"$data/standin.pid"
for _ in $(seq 1 150); do
  if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then exit 0; fi
  kill -0 "$(cat "$data/standin.pid")" 2>/dev/null || { cat "$data/standin.log" >&2; exit 1; }
  sleep 0.2
done
echo "SQL Server stand-in did not answer on port $port" >&2
exit 1
