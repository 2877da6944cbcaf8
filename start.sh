#!/usr/bin/env bash
# Builds, makes the database if missing, and serves http://127.0.0.1:8080/default.aspx.
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/App.vbproj
[ -f src/App_Data/auditing.db ] || sqlite3 src/App_Data/auditing.db < src/App_Data/schema.sql
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9123 &
trap "kill $!" EXIT
nginx -c "$PWD/nginx.conf"
