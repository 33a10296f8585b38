#!/usr/bin/env bash
# Builds, makes the database when it is missing and serves src/ on http://127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj
[ -f src/App_Data/security.db ] || sqlite3 src/App_Data/security.db < src/App_Data/schema.sql
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
trap 'kill $!' EXIT
nginx -p "$PWD/" -c nginx.conf
