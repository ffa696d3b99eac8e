#!/usr/bin/env bash
# Stops what example/start.sh started: nginx, the Mono FastCGI server, the SMTP sink, the stand-in servers, and PostgreSQL
# when start.sh was the one that started it.
here=$(cd "$(dirname "$0")" && pwd)
run=$here/run
for name in nginx fastcgi smtp servers; do
  pidfile=$run/$name.pid
  [ -f "$pidfile" ] || continue
  pid=$(cat "$pidfile")
  if kill "$pid" 2>/dev/null; then
    for _ in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
    echo "stopped $name ($pid)"
  fi
  rm -f "$pidfile"
done
if [ -f "$run/postgresql.started" ]; then
  pg_ctlcluster 15 main stop && echo "stopped PostgreSQL"
  rm -f "$run/postgresql.started"
fi
