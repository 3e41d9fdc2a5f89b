#!/usr/bin/env bash
# Starts (or stops) the local servers that the tests and a user's try need:
# a throwaway PostgreSQL cluster with PostGIS on 127.0.0.1:54329 (database gistest, user postgres, no password)
# and an FTP server on 127.0.0.1:2121 (user gis, password gis, root /tmp/gissuite-ftp).
#   bash services.sh start | stop
set -u
PGDATA=/tmp/gissuite-pg
PGBIN=$(ls -d /usr/lib/postgresql/*/bin 2>/dev/null | sort -V | tail -1)
FTPROOT=/tmp/gissuite-ftp
case "${1:-start}" in
start)
  bash "$0" stop >/dev/null 2>&1
  rm -rf "$PGDATA" && mkdir -p "$PGDATA" && chown postgres "$PGDATA"
  su postgres -c "$PGBIN/initdb -D $PGDATA -A trust -U postgres" >/dev/null
  su postgres -c "$PGBIN/pg_ctl -D $PGDATA -l $PGDATA/log -w -o '-p 54329 -k /tmp -c listen_addresses=127.0.0.1' start" >/dev/null
  psql -h 127.0.0.1 -p 54329 -U postgres -qc "CREATE DATABASE gistest"
  psql -h 127.0.0.1 -p 54329 -U postgres -d gistest -qc "CREATE EXTENSION postgis"
  rm -rf "$FTPROOT" && mkdir -p "$FTPROOT"
  nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u gis -P gis -d "$FTPROOT" -w >/tmp/gissuite-ftp.log 2>&1 &
  echo $! >/tmp/gissuite-ftp.pid
  sleep 1
  ;;
stop)
  [ -f "$PGDATA/postmaster.pid" ] && su postgres -c "$PGBIN/pg_ctl -D $PGDATA -m fast stop" >/dev/null
  [ -f /tmp/gissuite-ftp.pid ] && kill "$(cat /tmp/gissuite-ftp.pid)" 2>/dev/null; rm -f /tmp/gissuite-ftp.pid
  ;;
esac
exit 0
