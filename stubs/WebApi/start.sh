#!/usr/bin/env bash
# Stand-in for the WebApi server: builds it when needed, starts it in the background on
# 127.0.0.1 and waits until it answers.
#
#   stubs/WebApi/start.sh [--port N] [--key KEY] [--data DIR] [--downloads DIR] [--assemblies DIR]
#                         [--tpv-version V] [--tpv-version-script N]
#   stubs/WebApi/start.sh stop [--data DIR]
#
# Defaults (also from the environment): WEBAPI_PORT=5080, WEBAPI_KEY=standin-key,
# WEBAPI_DATA=${TMPDIR:-/tmp}/welvitia-webapi, WEBAPI_DOWNLOADS=<data>/downloads,
# WEBAPI_ASSEMBLIES=<data>/assemblies. --tpv-version/--tpv-version-script set the TPV row of
# CFG_Version (through the stand-in's own PUT /Data) once it answers.
# Prints the URL and the process id; the pid is kept in <data>/webapi.pid, the log in <data>/webapi.log.
set -euo pipefail

here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
port="${WEBAPI_PORT:-5080}"
key="${WEBAPI_KEY:-standin-key}"
data="${WEBAPI_DATA:-${TMPDIR:-/tmp}/welvitia-webapi}"
downloads="${WEBAPI_DOWNLOADS:-}"
assemblies="${WEBAPI_ASSEMBLIES:-}"
tpv_version=""
tpv_script=""
action=start

while [ $# -gt 0 ]; do
    case "$1" in
        stop) action=stop ;;
        --port) port="$2"; shift ;;
        --key) key="$2"; shift ;;
        --data) data="$2"; shift ;;
        --downloads) downloads="$2"; shift ;;
        --assemblies) assemblies="$2"; shift ;;
        --tpv-version) tpv_version="$2"; shift ;;
        --tpv-version-script) tpv_script="$2"; shift ;;
        *) echo "start.sh: unknown argument $1" >&2; exit 2 ;;
    esac
    shift
done

mkdir -p "$data"
data="$(cd "$data" && pwd)"
pidfile="$data/webapi.pid"

running() { [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; }

if [ "$action" = stop ]; then
    if running; then
        pid="$(cat "$pidfile")"
        kill "$pid"
        for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f "$pidfile"
    exit 0
fi

if running; then
    echo "start.sh: the stand-in already runs for $data (pid $(cat "$pidfile")); use: start.sh stop --data $data" >&2
    exit 1
fi

if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
    echo "start.sh: port $port is already in use" >&2
    exit 1
fi

dll="$here/bin/Debug/net10.0/WebApiStandIn.dll"
if [ ! -f "$dll" ] || [ -n "$(find "$here" -maxdepth 1 \( -name '*.cs' -o -name '*.csproj' -o -name '*.sql' \) -newer "$dll")" ]; then
    dotnet build "$here/WebApiStandIn.csproj" --nologo > "$data/build.log" 2>&1 || { cat "$data/build.log" >&2; exit 1; }
fi

args=(--Port "$port" --ApiKey "$key" --DataFolder "$data")
[ -n "$downloads" ] && args+=(--DownloadsFolder "$downloads")
[ -n "$assemblies" ] && args+=(--AssembliesFolder "$assemblies")
setsid dotnet "$dll" "${args[@]}" >"$data/webapi.log" 2>&1 < /dev/null &
echo $! > "$pidfile"

url="http://127.0.0.1:$port"
python3 - "$url" "$key" "$tpv_version" "$tpv_script" "$(cat "$pidfile")" <<'EOF' || { echo "start.sh: the stand-in did not start (or CFG_Version was not set); see $data/webapi.log" >&2; kill "$(cat "$pidfile")" 2>/dev/null; rm -f "$pidfile"; exit 1; }
import json, os, sys, time, urllib.error, urllib.request
url, key, version, script, pid = sys.argv[1:6]
for _ in range(300):
    try:
        urllib.request.urlopen(url + "/updatetpv/", timeout=1)
    except urllib.error.HTTPError:
        break  # it answers (404: nothing to download there)
    except OSError:
        os.kill(int(pid), 0)  # raises when the server has stopped
        time.sleep(0.1)
else:
    sys.exit(1)
fields = [{"Field": "Interno", "Value": "TPV", "IsKey": True}]
if version: fields.append({"Field": "Version", "Value": version, "IsKey": False})
if script: fields.append({"Field": "VersionScript", "Value": int(script), "IsKey": False})
if len(fields) > 1:
    request = urllib.request.Request(url + "/Data", method="PUT", data=json.dumps([{"Table": "CFG_Version", "Fields": fields}]).encode(),
                                     headers={"Content-Type": "application/json", "X-ApiKey": key, "X-ApiVersion": "1"})
    urllib.request.urlopen(request, timeout=10)
EOF

echo "URL=$url PID=$(cat "$pidfile")"
