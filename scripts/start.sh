#!/usr/bin/env bash
# Builds the site, then starts PostgreSQL, the Mono FastCGI host and nginx on 127.0.0.1.
set -euo pipefail
source "$(dirname "$0")/env.sh"
bash "$ROOT/scripts/build.sh"
mkdir -p "$ROOT/run"

if [ ! -f "$PGDATA/PG_VERSION" ]; then
  mkdir -p "$PGDATA"
  [ "$(id -u)" = 0 ] && chown postgres "$PGDATA"
  pg "$PGBIN/initdb" -D "$PGDATA" -U postgres --auth=trust >/dev/null
fi
if ! pg "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null; then
  pg "$PGBIN/pg_ctl" -D "$PGDATA" -l "$PGDATA/server.log" -w start \
    -o "-c listen_addresses=127.0.0.1 -p $PGPORT -c unix_socket_directories=''" >/dev/null
fi
if ! psql -h 127.0.0.1 -p $PGPORT -U postgres -tAc "SELECT 1 FROM pg_database WHERE datname = 'mediware'" | grep -q 1; then
  psql -h 127.0.0.1 -p $PGPORT -U postgres -qc "CREATE DATABASE mediware"
  psql -h 127.0.0.1 -p $PGPORT -U postgres -d mediware -q -v ON_ERROR_STOP=1 -f "$ROOT/db/schema.sql"
fi

if ! [ -f "$ROOT/run/fastcgi.pid" ] || ! kill -0 "$(cat "$ROOT/run/fastcgi.pid")" 2>/dev/null; then
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/site/" /socket=tcp:127.0.0.1:9000 \
    >"$ROOT/run/fastcgi.log" 2>&1 &
  echo $! >"$ROOT/run/fastcgi.pid"
fi
if ! [ -f "$ROOT/run/nginx.pid" ] || ! kill -0 "$(cat "$ROOT/run/nginx.pid")" 2>/dev/null; then
  nginx -p "$ROOT/" -c conf/nginx.conf
fi

for _ in $(seq 1 120); do
  if curl -sf -o /dev/null "http://127.0.0.1:8080/NS/MedicationSheet.aspx"; then
    echo "Serving http://127.0.0.1:8080/NS/MedicationSheet.aspx"
    exit 0
  fi
  sleep 1
done
echo "The page did not answer; see run/fastcgi.log and run/nginx-error.log" >&2
exit 1
