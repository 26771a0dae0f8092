#!/usr/bin/env bash
# Installs what the site needs, builds it, loads the database afresh and serves src/ on http://127.0.0.1:8080
# (nginx in front of fastcgi-mono-server4). scripts/stop.sh stops it again.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v fastcgi-mono-server4 >/dev/null || ! command -v nginx >/dev/null || ! command -v mcs >/dev/null; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete mono-fastcgi-server4 nginx-light postgresql
fi
(cd src && npm install --no-audit --no-fund --silent)
dotnet build src/App.vbproj -nologo -v q
bash scripts/stop.sh
bash scripts/db.sh
mkdir -p .run
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >.run/mono.log 2>&1 &
echo $! >.run/mono.pid
nginx -p "$PWD/" -c host/nginx.conf
tries=0
until curl -fs -o /dev/null http://127.0.0.1:8080/login.aspx; do
    (( ++tries < 60 )) || { echo "The site did not start: see .run/mono.log" >&2; exit 1; }
    sleep 2
done
echo "Site up: http://127.0.0.1:8080/verbalorder.aspx?Pt_No=P0001&IpNo=IP0001&AdmitDate=01/12/2026&DoCode=D001"
