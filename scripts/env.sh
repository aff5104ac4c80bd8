# Shared settings of the project's scripts: the checkout, the database's folder and port.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
PGPORT=5439
PGDATA=$ROOT/.pgdata
# PostgreSQL runs as the user postgres when started by root; it needs a folder it can reach.
if [ "$(id -u)" = 0 ] && ! runuser -u postgres -- test -x "$ROOT"; then
  PGDATA=/var/lib/postgresql/medication-sheet
fi
pg() { if [ "$(id -u)" = 0 ]; then (cd / && runuser -u postgres -- "$@"); else "$@"; fi; }
