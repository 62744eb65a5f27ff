#!/usr/bin/env bash
# Starts SetupTPV or UpdateTPV here as the point of sale runs them, with the stand-ins of stubs/:
# the SQL Server stand-in, the WebApi stand-in (which also serves the update downloads) and the
# WelvitiaTPV stand-in's installation (its exe, its registry key and its database files).
#
#   stubs/run.sh setup            SetupTPV
#   stubs/run.sh update [ARGS]    UpdateTPV, with its own arguments (/q, folder zips such as Informes.zip)
#
# The installation lives in $WELVITIA_RUN/tpv (default .run/tpv). The update downloads are served from
# $WELVITIA_DOWNLOADS (default .run/downloads); CFG_Version's TPV row is set from $TPV_VERSION and
# $TPV_VERSION_SCRIPT when given. Ports: $SQL_PORT (default 14330), $API_PORT (default 5080).
# Both stand-ins are stopped when the program ends. Needs a display (or run it under xvfb-run -a).
set -euo pipefail
root="$(cd "$(dirname "$0")/.." && pwd)"
program="${1:?usage: stubs/run.sh setup|update [args]}"; shift
run="${WELVITIA_RUN:-$root/.run}"
sql_port="${SQL_PORT:-14330}" sql_user=sa sql_password=StandIn.1
api_port="${API_PORT:-5080}" api_key=standin-key
install="$run/tpv"
mkdir -p "$run" "$install/Data" "${WELVITIA_DOWNLOADS:=$run/downloads}"

dotnet build "$root/Welvitia.slnx" -nologo -v q >"$run/build.log" 2>&1 || { cat "$run/build.log" >&2; exit 1; }

sql_pid="$("$root/stubs/SqlServer/start.sh" --port "$sql_port" --data "$run/sql" --user "$sql_user" --password "$sql_password")"
api_args=(--port "$api_port" --key "$api_key" --data "$run/webapi" --downloads "$WELVITIA_DOWNLOADS")
[ -n "${TPV_VERSION:-}" ] && api_args+=(--tpv-version "$TPV_VERSION")
[ -n "${TPV_VERSION_SCRIPT:-}" ] && api_args+=(--tpv-version-script "$TPV_VERSION_SCRIPT")
trap 'kill "$sql_pid"; "$root/stubs/WebApi/start.sh" stop --data "$run/webapi"' EXIT
"$root/stubs/WebApi/start.sh" "${api_args[@]}" >/dev/null

# The TPV's installation: the program's files, WelvitiaTPV.exe, the database files and the registry key.
case "$program" in
    setup) cp -r "$root/005_SetupTPV/src/bin/Debug/net48/." "$install/" ;;
    update) cp -r "$root/007_UpdateTPV/src/bin/Debug/net48/." "$install/" ;;
    *) echo "usage: stubs/run.sh setup|update [args]" >&2; exit 2 ;;
esac
[ -f "$install/WelvitiaTPV.exe" ] || cp "$root/stubs/WelvitiaTPV/bin/Debug/net48/WelvitiaTPV.exe" "$install/"
if [ ! -f "$install/Data/TPV.MDF" ]; then
    python3 -c 'import sqlite3, sys; db = sqlite3.connect(sys.argv[2]); db.executescript(open(sys.argv[1]).read()); db.commit()' \
        "$root/005_SetupTPV/src/Data/TPV.sql" "$install/Data/TPV.MDF"
    : > "$install/Data/TPV_Log.LDF"
fi
export MONO_IOMAP=all
mono "$install/WelvitiaTPV.exe" /install TPV "http://127.0.0.1:$api_port" "$api_key"

if [ "$program" = setup ]; then
    echo "SQL Server stand-in: server 127.0.0.1,$sql_port  user $sql_user  password $sql_password"
    mono "$install/SetupTPV.exe"
else
    mono "$install/WelvitiaTPV.exe" /setup "127.0.0.1,$sql_port" "$sql_user" "$sql_password"
    http_proxy="http://127.0.0.1:$api_port" no_proxy=127.0.0.1,localhost mono "$install/UpdateTPV.exe" "$@"
fi
