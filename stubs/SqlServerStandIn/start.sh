#!/bin/bash
# Starts the SQL Server stand-in: a PostgreSQL cluster of its own on loopback (port 5433) and
# SqlServerStandIn.exe on 127.0.0.1:1433 (build the project first). stop.sh stops both.
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
PGDATA=${STANDIN_PGDATA:-/tmp/sqlserverstandin/pgdata}
PGPORT=${STANDIN_PGPORT:-5433}
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
AS=""; [ "$(id -u)" = 0 ] && AS="runuser -u postgres --"
mkdir -p "$(dirname "$PGDATA")"
[ "$(id -u)" = 0 ] && chown postgres "$(dirname "$PGDATA")"
if [ ! -f "$PGDATA/PG_VERSION" ]; then
  $AS "$PGBIN/initdb" -D "$PGDATA" -U postgres -A trust -E UTF8 --locale=C.UTF-8 >/dev/null
fi
$AS "$PGBIN/pg_ctl" -D "$PGDATA" status >/dev/null || $AS "$PGBIN/pg_ctl" -D "$PGDATA" -o "-p $PGPORT -k /tmp -c listen_addresses=127.0.0.1" -l "$PGDATA/../pg.log" -w start
nohup mono "$HERE/bin/Debug/net48/SqlServerStandIn.exe" 1433 "Host=127.0.0.1;Port=$PGPORT;Username=postgres" \
  > "$(dirname "$PGDATA")/standin.log" 2>&1 &
echo $! > "$(dirname "$PGDATA")/standin.pid"
for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0 || sleep 0.2; done 2>/dev/null
echo "stand-in did not start, see $(dirname "$PGDATA")/standin.log"; exit 1
