#!/bin/bash
# Stops what start.sh started: the stand-in and its PostgreSQL cluster.
PGDATA=${STANDIN_PGDATA:-/tmp/sqlserverstandin/pgdata}
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
AS=""; [ "$(id -u)" = 0 ] && AS="runuser -u postgres --"
PIDF="$(dirname "$PGDATA")/standin.pid"
[ -f "$PIDF" ] && kill "$(cat "$PIDF")" 2>/dev/null; rm -f "$PIDF"
$AS "$PGBIN/pg_ctl" -D "$PGDATA" -m fast -w stop
