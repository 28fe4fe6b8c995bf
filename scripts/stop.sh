#!/bin/bash
# Stops what scripts/start.sh started (PostgreSQL stays up).
cd "$(dirname "$0")/.."
[ -f run/nginx.pid ] && nginx -p "$PWD/" -c conf/nginx.conf -s stop 2>/dev/null
for p in run/*.pid; do
  [ -f "$p" ] || continue
  pid=$(cat "$p"); kill "$pid" 2>/dev/null
  for i in 1 2 3 4 5; do kill -0 "$pid" 2>/dev/null || break; sleep 1; done
  kill -9 "$pid" 2>/dev/null; rm -f "$p"
done
true
