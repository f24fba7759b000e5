#!/bin/bash
# Stand-in for the SQL Server: a throwaway PostgreSQL 15 cluster (Debian's postgresql) in folder DIR,
# on 127.0.0.1 and a free port (5433 when free), trust auth.
#   pgserver.sh start DIR   prints the export line for DRARELIX_DB
#   pgserver.sh stop DIR
set -e
BIN=/usr/lib/postgresql/15/bin
CMD=$1; DIR=$2
[ -n "$DIR" ] || { echo "usage: $0 start|stop DIR" >&2; exit 2; }
run() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
case "$CMD" in
start)
  mkdir -p "$DIR"; [ "$(id -u)" = 0 ] && chown postgres "$DIR"
  if [ ! -f "$DIR/data/PG_VERSION" ]; then
    run $BIN/initdb -D "$DIR/data" -U postgres -A trust -E UTF8 --locale=C.UTF-8 >"$DIR/initdb.log"
  fi
  PORT=5433
  while (exec 3<>/dev/tcp/127.0.0.1/$PORT) 2>/dev/null; do PORT=$((PORT+1)); done
  run $BIN/pg_ctl -D "$DIR/data" -l "$DIR/server.log" -w \
    -o "-h 127.0.0.1 -p $PORT -k $DIR -c fsync=off -c max_connections=200" start >/dev/null
  echo "export DRARELIX_DB='Provider=SQLOLEDB;Data Source=127.0.0.1,$PORT;Initial Catalog=postgres;User ID=postgres;Password='"
  ;;
stop)
  run $BIN/pg_ctl -D "$DIR/data" -m fast stop >/dev/null
  ;;
*) echo "usage: $0 start|stop DIR" >&2; exit 2 ;;
esac
