#!/usr/bin/env bash
# Stops what scripts/start.sh started (by the pids it wrote into run/); PostgreSQL keeps running.
cd "$(dirname "$0")/.."
for f in run/nginx.pid run/web.pid run/service.lock run/sqlserver.pid run/smtp.pid; do
  [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null
  rm -f "$f"
done
exit 0
