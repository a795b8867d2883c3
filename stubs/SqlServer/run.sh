#!/usr/bin/env bash
# Starts the SQL Server stand-in (built) on 127.0.0.1:PORT with data folder DATA, loading
# src/Database/*.sql into a new folder first; waits until it listens, then prints its pid.
#   run.sh DATA PORT LOGFILE
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
data=$1 port=$2 log=$3
dll="$here/bin/Debug/net10.0/SqlServerStandIn.dll"
if [ ! -e "$data/PCS.db" ]; then
  for script in "$here"/../../src/Database/*.sql; do
    dotnet "$dll" --data "$data" --load "$(basename "$script" .sql)" "$script"
  done
fi
dotnet "$dll" --data "$data" --port "$port" --verbose > "$log" 2>&1 &
pid=$!
for _ in $(seq 1 100); do
  if (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "$pid"; exit 0; fi
  kill -0 "$pid" 2>/dev/null || break
  sleep 0.1
done
echo "the SQL Server stand-in did not start; see $log" >&2
exit 1
