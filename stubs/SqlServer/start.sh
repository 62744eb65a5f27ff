#!/usr/bin/env bash
# Stand-in for Microsoft SQL Server: builds it when its sources are newer than the build, starts it in the
# background with the given settings, waits until its port listens, and prints its process id.
# Usage: stubs/SqlServer/start.sh [--port 1433] [--bind 127.0.0.1] [--data DIR] [--user sa] [--password P]
#   (or the SQLSTANDIN_PORT/_BIND/_DATA/_USER/_PASSWORD variables; see Program.cs)
#   Log: $SQLSTANDIN_LOG (default /tmp/sqlserver-standin.<port>.log); PID also written to <data>/sqlserver.pid.
#   Stop it with: stubs/SqlServer/start.sh stop --data DIR   (or kill <pid>)
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
data="${SQLSTANDIN_DATA:-${TMPDIR:-/tmp}/sqlserver-standin}"
port="${SQLSTANDIN_PORT:-1433}"; bind="${SQLSTANDIN_BIND:-127.0.0.1}"
args=("$@")
for ((i = 0; i < ${#args[@]}; i++)); do
  case "${args[$i]}" in
    --data) data="${args[$((i + 1))]}" ;; --data=*) data="${args[$i]#--data=}" ;;
    --port) port="${args[$((i + 1))]}" ;; --port=*) port="${args[$i]#--port=}" ;;
    --bind) bind="${args[$((i + 1))]}" ;; --bind=*) bind="${args[$i]#--bind=}" ;;
  esac
done
if [ "${1:-}" = stop ]; then
  [ -f "$data/sqlserver.pid" ] && kill "$(cat "$data/sqlserver.pid")" 2>/dev/null || true
  rm -f "$data/sqlserver.pid"; exit 0
fi
mkdir -p "$data"
dll="$here/bin/Debug/net10.0/SqlServerStandIn.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.cs' -o -name '*.csproj' \) -newer "$dll")" ]; then
  dotnet build "$here/SqlServerStandIn.csproj" -nologo -v q >"/tmp/sqlserver-standin.build.log" 2>&1 \
    || { cat /tmp/sqlserver-standin.build.log >&2; exit 1; }
fi
log="${SQLSTANDIN_LOG:-/tmp/sqlserver-standin.$port.log}"
nohup dotnet "$dll" "$@" >"$log" 2>&1 &
pid=$!
echo "$pid" >"$data/sqlserver.pid"
for _ in $(seq 1 150); do
  if (exec 3<>"/dev/tcp/$bind/$port") 2>/dev/null; then echo "$pid"; exit 0; fi
  if ! kill -0 "$pid" 2>/dev/null; then cat "$log" >&2; exit 1; fi
  sleep 0.2
done
echo "SQL Server stand-in did not listen on $bind:$port (log: $log)" >&2
kill "$pid"; exit 1
