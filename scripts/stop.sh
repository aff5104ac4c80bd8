#!/usr/bin/env bash
# Stops nginx, the Mono FastCGI host and PostgreSQL started by start.sh.
source "$(dirname "$0")/env.sh"
[ -f "$ROOT/run/nginx.pid" ] && nginx -p "$ROOT/" -c conf/nginx.conf -s stop 2>/dev/null
[ -f "$ROOT/run/fastcgi.pid" ] && kill "$(cat "$ROOT/run/fastcgi.pid")" 2>/dev/null && rm -f "$ROOT/run/fastcgi.pid"
[ -f "$PGDATA/postmaster.pid" ] && pg "$PGBIN/pg_ctl" -D "$PGDATA" -w stop >/dev/null
exit 0
