#!/usr/bin/env bash
# Stops what start.sh started (nginx, fastcgi-mono-server4, the SQL Server stand-in), by the pids it kept.
cd "$(dirname "$0")"
RUN=${ELRITEC_RUN:-/tmp/elritec-run}
for p in nginx fastcgi sqlserver; do
  f="$RUN/$p.pid"
  [ -f "$f" ] || continue
  pid=$(cat "$f")
  if kill -0 "$pid" 2>/dev/null; then
    kill "$pid"
    for _ in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done
    kill -0 "$pid" 2>/dev/null && kill -9 "$pid"
    echo "stopped $p (pid $pid)"
  fi
  rm -f "$f"
done
