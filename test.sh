#!/bin/bash
# The build-and-test command: builds, loads the database, starts the SQL Server stand-in (unless one runs),
# runs the tests in tests/ and stops the stand-in again. Exits with the tests' exit code.
cd "$(dirname "$0")" && mkdir -p logs || exit 1
set -e
dotnet build src/requestXpress.vbproj
dotnet build stubs/SqlServer -c Release
./db.sh
export PATH=$PWD/stubs:$PATH MONO_IOMAP=all
up() { for i in $(seq ${1:-1}); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && return; sleep .5; done; false; }
if ! up; then
  dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll >logs/sqlserver-test.log 2>&1 & pid=$!
  trap 'kill $pid' EXIT
  up 60
fi
dotnet test tests
