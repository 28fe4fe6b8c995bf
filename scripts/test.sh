#!/bin/bash
# Builds the service, starts it on a new database with the stand-ins, loads the test data
# (tests/data/*.sql, through the SQL Server stand-in), runs every test and stops what it started.
cd "$(dirname "$0")/.."
trap 'bash scripts/stop.sh' EXIT
pg_ctlcluster 15 main start 2>/dev/null
runuser -u postgres -- dropdb --if-exists --force garvolio
bash scripts/start.sh || exit 1
dotnet stubs/bin/Debug/net10.0/Stubs.dll load garvolio garvolio garvolio tests/data/*.sql || exit 1
dotnet test tests/Garvolio.Tests
