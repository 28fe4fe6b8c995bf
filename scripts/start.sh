#!/bin/bash
# Builds the service and starts it at http://127.0.0.1:8080/Garvolio.asmx
# (fastcgi-mono-server4 behind nginx). scripts/stop.sh stops what it started.
set -e
cd "$(dirname "$0")/.."
ROOT=$PWD
mkdir -p run
dotnet build src/BrimeVan.vbproj -nologo -v q
export MONO_IOMAP=all
nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! > run/fastcgi.pid
nginx -p "$ROOT/" -c conf/nginx.conf
for i in $(seq 1 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/Garvolio.asmx/CheckGarvolioSoap && break
  sleep 1
done
echo "service at http://127.0.0.1:8080/Garvolio.asmx"
