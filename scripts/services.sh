#!/usr/bin/env bash
# Starts (or stops) what the program talks to on this machine: MariaDB, the SQL Server stand-in,
# the web stand-in, the SMTP sink and the MQTT broker. Everything runs on 127.0.0.1; state lives in .run/.
# Usage: scripts/services.sh start|stop
set -u
ROOT=$(cd "$(dirname "$0")/.." && pwd)
RUN=$ROOT/.run
mkdir -p "$RUN"
. "$ROOT/scripts/env.sh"

wait_port() { # port seconds
  for _ in $(seq 1 $(( $2 * 5 ))); do
    (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.2
  done
  echo "nothing answers on port $1" >&2; return 1
}

start_bg() { # name command...
  local name=$1; shift
  "$@" >"$RUN/$name.log" 2>&1 &
  echo $! >"$RUN/$name.pid"
}

stop_one() {
  [ -f "$RUN/$1.pid" ] && kill "$(cat "$RUN/$1.pid")" 2>/dev/null
  rm -f "$RUN/$1.pid"
}

start() {
  # MariaDB with its own data folder
  if [ ! -d "$RUN/mariadb/mysql" ]; then
    mkdir -p "$RUN/mariadb"
    mariadb-install-db --no-defaults --datadir="$RUN/mariadb" --user=root --auth-root-authentication-method=normal >"$RUN/mariadb-install.log" 2>&1 || { cat "$RUN/mariadb-install.log"; return 1; }
  fi
  start_bg mariadb mariadbd --no-defaults --user=root --datadir="$RUN/mariadb" --socket="$RUN/mariadb.sock" \
    --port=$MARIADB_PORT --bind-address=127.0.0.1 --skip-name-resolve=0 --lower-case-table-names=1 \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --sql-mode=NO_BACKSLASH_ESCAPES,PIPES_AS_CONCAT,ANSI_QUOTES --pid-file="$RUN/mariadbd.pid"
  wait_port $MARIADB_PORT 60 || return 1

  start_bg web python3 "$ROOT/stubs/web/server.py" $WEB_PORT
  start_bg smtp /usr/bin/python3 -m aiosmtpd -n -c aiosmtpd.handlers.Mailbox "$RUN/mail" -l 127.0.0.1:$SMTP_PORT
  wait_port $WEB_PORT 20 && wait_port $SMTP_PORT 20
}

stop() {
  for s in smtp web sqlserver mosquitto; do stop_one $s; done
  [ -f "$RUN/mariadbd.pid" ] && kill "$(cat "$RUN/mariadbd.pid")" 2>/dev/null
  rm -f "$RUN/mariadb.pid"
  return 0
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
