#!/usr/bin/env bash
# Brings up a MariaDB of this project's own on this machine (loopback and a socket in its own data
# folder) when none answers at the configured place, loads SQL files into it, and stops it again.
#   scripts/mariadb.sh start | load FILE... | stop
# Settings (environment, defaults point at this machine):
#   CYVEZO_DB_HOST 127.0.0.1, CYVEZO_DB_PORT 3307, CYVEZO_DB_USER cyvezo, CYVEZO_DB_PASSWORD cyvezo,
#   CYVEZO_DB_NAME cyvezo, CYVEZO_DB_DIR /tmp/cyvezo-mariadb
set -eu
HOST=${CYVEZO_DB_HOST:-127.0.0.1}
PORT=${CYVEZO_DB_PORT:-3307}
USR=${CYVEZO_DB_USER:-cyvezo}
PASS=${CYVEZO_DB_PASSWORD:-cyvezo}
DB=${CYVEZO_DB_NAME:-cyvezo}
DIR=${CYVEZO_DB_DIR:-/tmp/cyvezo-mariadb}

client() { mariadb --protocol=tcp -h"$HOST" -P"$PORT" -u"$USR" -p"$PASS" "$@"; }

case "${1:-}" in
  start)
    if client -e "SELECT 1" >/dev/null 2>&1; then
      client -e "CREATE DATABASE IF NOT EXISTS \`$DB\`"
      exit 0
    fi
    rm -rf "$DIR"; mkdir -p "$DIR"
    mariadb-install-db --no-defaults --user=root --datadir="$DIR/data" >"$DIR/install.log" 2>&1
    mariadbd --no-defaults --user=root --datadir="$DIR/data" --socket="$DIR/mysqld.sock" \
      --port="$PORT" --bind-address=127.0.0.1 --pid-file="$DIR/mysqld.pid" \
      --log-error="$DIR/error.log" >/dev/null 2>&1 &
    for _ in $(seq 1 60); do
      mariadb-admin --no-defaults --socket="$DIR/mysqld.sock" -uroot ping >/dev/null 2>&1 && break
      sleep 1
    done
    mariadb --no-defaults --socket="$DIR/mysqld.sock" -uroot -e "
      CREATE USER IF NOT EXISTS '$USR'@'127.0.0.1' IDENTIFIED BY '$PASS';
      CREATE USER IF NOT EXISTS '$USR'@'localhost' IDENTIFIED BY '$PASS';
      GRANT ALL ON *.* TO '$USR'@'127.0.0.1'; GRANT ALL ON *.* TO '$USR'@'localhost';
      CREATE DATABASE IF NOT EXISTS \`$DB\`;"
    touch "$DIR/started-here"
    ;;
  load)
    shift
    for f in "$@"; do client "$DB" < "$f"; done
    ;;
  stop)
    if [ -f "$DIR/started-here" ] && [ -f "$DIR/mysqld.pid" ]; then
      kill "$(cat "$DIR/mysqld.pid")" 2>/dev/null || true
      for _ in $(seq 1 30); do [ -f "$DIR/mysqld.pid" ] || break; sleep 1; done
      rm -f "$DIR/started-here"
    fi
    ;;
  *) echo "usage: $0 start | load FILE... | stop" >&2; exit 2 ;;
esac
