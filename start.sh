#!/usr/bin/env bash
# ./start.sh: installs what is missing, builds, makes the database when there is none and serves http://127.0.0.1:8080/ until stopped.
# ./start.sh --fresh <command>: the same on a fresh database in the background; runs the command, stops and exits with its status.
set -euo pipefail
cd "$(dirname "$0")"
here=$PWD
fresh=false
if [ "${1:-}" = --fresh ]; then fresh=true; shift; fi

packages="mono-devel libmono-sqlite4.0-cil mono-fastcgi-server4 nginx-light sqlite3 curl"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
mkdir -p run src/App_JScript src/App_Data
if [ ! -f src/App_JScript/jquery-3.4.1.min.js ]; then
  npm install --prefix run --no-save --no-package-lock jquery@3.4.1
  cp run/node_modules/jquery/dist/jquery.min.js src/App_JScript/jquery-3.4.1.min.js
fi
dotnet build src/App.vbproj
dotnet build stubs/YubicoValidation
cp stubs/default.aspx src/default.aspx
if $fresh; then rm -f src/App_Data/security.db; fi
if [ ! -f src/App_Data/security.db ]; then sqlite3 src/App_Data/security.db < src/schema.sql; fi

pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; }
trap stop EXIT
PATH="$here/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
pids+=($!)
mono stubs/YubicoValidation/bin/Debug/net48/YubicoValidation.exe http://127.0.0.1:8081/ $(sqlite3 -separator ' ' src/App_Data/security.db "SELECT YubicoClientID, YubicoSecretKey FROM SystemSettings") &
pids+=($!)
nginx -p "$here" -c nginx.conf -g 'daemon off;' &
pids+=($!)
for i in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/ && break
  sleep 1
done
echo "Serving http://127.0.0.1:8080/"
if [ $# -gt 0 ]; then
  "$@"
else
  wait
fi
