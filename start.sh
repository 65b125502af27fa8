#!/bin/sh
# Builds the setup pages and serves src/ on http://127.0.0.1:8080/ (fastcgi-mono-server4 behind nginx).
set -e
cd "$(dirname "$0")"
dotnet build src/BraleMexSetup.vbproj
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > fastcgi.log 2>&1 &
nginx -c "$PWD/nginx.conf" -p "$PWD"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/setup.aspx && exit; sleep 2; done
exit 1
