#!/usr/bin/env bash
# Builds and starts the shop: the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, Mono's
# FastCGI server with src/ on 127.0.0.1:9000, and nginx on http://127.0.0.1:8080/ in front of it.
# Usage: bash start.sh [data.sql ...]. The database file is $PROJECT_DB (default data/project.db);
# db/schema.sql creates it when it does not exist, and each data file given runs on every start.
set -e
here=$(cd "$(dirname "$0")" && pwd)
db=${PROJECT_DB:-$here/data/project.db}
mkdir -p "$(dirname "$db")"
dotnet build "$here/src/myproject.vbproj" -nologo -v q
dotnet build "$here/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
dotnet "$here/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" "$db" "$here/db/schema.sql" "$@" &
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.2; done
fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:9000 &
nginx -p "$run/" -e stderr -c "$here/conf/nginx.conf" -g 'daemon off;' &
echo "The shop is on http://127.0.0.1:8080/mian.aspx"
wait -n
