#!/bin/bash
# Builds requestXpress, loads its database, starts the SQL Server stand-in, fastcgi-mono-server4 and nginx
# and prints the address. Run again to restart; "./start.sh stop" stops what it started.
cd "$(dirname "$0")" && mkdir -p logs || exit 1
for f in logs/*.pid; do
  p=$(cat "$f" 2>/dev/null) && kill "$p" 2>/dev/null && while kill -0 "$p" 2>/dev/null; do sleep .2; done; rm -f "$f"
done
[ "$1" = stop ] && exit
set -e
dotnet build src/requestXpress.vbproj
dotnet build stubs/SqlServer -c Release
./db.sh
export PATH=$PWD/stubs:$PATH MONO_IOMAP=all
up() { for i in $(seq ${2:-1}); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return; sleep .5; done; false; }
if ! up 1433; then
  dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll >logs/sqlserver.log 2>&1 & echo $! >logs/sqlserver.pid
  up 1433 60
fi
fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9001 >logs/fastcgi.log 2>&1 & echo $! >logs/fastcgi.pid
nginx -p "$PWD/" -c host/nginx.conf -e logs/nginx-error.log
up 9001 60 && curl -so /dev/null -m 300 http://127.0.0.1:8080/
echo "requestXpress: http://127.0.0.1:8080/"
