#!/usr/bin/env bash
# Stops what scripts/start.sh started.
RUN=$(cd "$(dirname "$0")/.." && pwd)/run
[ -f "$RUN/nginx/nginx.pid" ] && nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx" -s stop 2>/dev/null
for s in fastcgi smtp platform sqlserver; do
  [ -f "$RUN/$s.pid" ] && kill "$(cat "$RUN/$s.pid")" 2>/dev/null
  rm -f "$RUN/$s.pid"
done
true
