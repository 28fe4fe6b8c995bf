#!/bin/bash
# Starts PostgreSQL, the stand-ins from stubs/ (SQL Server on 127.0.0.1:1433, reverse geocoding on
# 127.0.0.1:8081) and the service at http://127.0.0.1:8080/Garvolio.asmx (fastcgi-mono-server4
# behind nginx). A new database gets the schema db/Garvolio.sql. scripts/stop.sh stops it all.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD
mkdir -p run
bash scripts/stop.sh
export MONO_IOMAP=all
dotnet build src/BrimeVan.vbproj -nologo -v q
dotnet build stubs/Stubs.vbproj -nologo -v q
STUBS="dotnet stubs/bin/Debug/net10.0/Stubs.dll"

pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
runuser -u postgres -- psql -qc "do \$\$ begin if not exists (select from pg_roles where rolname = 'garvolio') then create role garvolio login password 'garvolio'; end if; end \$\$;"
if ! runuser -u postgres -- psql -tAc "select 1 from pg_database where datname = 'garvolio'" | grep -q 1; then
  runuser -u postgres -- createdb -O garvolio garvolio
  $STUBS load garvolio garvolio garvolio db/Garvolio.sql
fi

nohup $STUBS serve > run/stubs.log 2>&1 &
echo $! > run/stubs.pid
nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
nginx -p "$ROOT/" -c conf/nginx.conf
for i in $(seq 1 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/Garvolio.asmx/CheckGarvolioSoap && break
  sleep 1
done
echo "service at http://127.0.0.1:8080/Garvolio.asmx"
