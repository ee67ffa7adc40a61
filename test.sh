#!/bin/bash
# The build-and-test command: builds, loads the database, starts PostgreSQL and the SQL Server stand-in (unless
# they run), runs the tests in tests/ and stops what it started. Exits with the tests' exit code.
cd "$(dirname "$0")" && mkdir -p logs || exit 1
set -e
dotnet build src/requestXpress.vbproj
dotnet build stubs/SqlServer -c Release
stop=
trap 'eval "$stop"' EXIT
pg_ctlcluster 15 main status >/dev/null 2>&1 || stop="pg_ctlcluster 15 main stop"
./db.sh
export PATH=$PWD/stubs:$PATH MONO_IOMAP=all
up() { for i in $(seq ${1:-1}); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && return; sleep .5; done; false; }
if ! up; then
  dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll >logs/sqlserver-test.log 2>&1 & stop="kill $!; $stop"
  up 60
fi
dotnet test tests
