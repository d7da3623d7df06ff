#!/usr/bin/env bash
# Starts (or stops) what the program talks to on this machine: MariaDB, the SQL Server stand-in,
# the web stand-in, the SMTP sink, the MQTT broker and CUPS with a PDF printer. Everything runs
# on 127.0.0.1; state lives in .run/.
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

up() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }

start_bg() { # name command...  (leaves a service that is already running alone)
  local name=$1; shift
  [ -f "$RUN/$name.pid" ] && kill -0 "$(cat "$RUN/$name.pid")" 2>/dev/null && return 0
  "$@" >"$RUN/$name.log" 2>&1 &
  echo $! >"$RUN/$name.pid"
}

stop_one() {
  [ -f "$RUN/$1.pid" ] && kill "$(cat "$RUN/$1.pid")" 2>/dev/null
  rm -f "$RUN/$1.pid"
}

# MQTT broker: Debian's mosquitto with a websockets+TLS listener on 127.0.0.1:$MQTT_PORT, as MqttSl
# speaks wss only. Its certificate (for localhost) is signed by a local CA made here, which is added to
# Mono's trust store of this user. Each CA gets its own name: Mono's store files a CA under the hash of
# its name, and cert-sync keeps an older file of the same name rather than the new CA.
start_mqtt() {
  local d=$RUN/mqtt
  mkdir -p "$d"
  if [ ! -f "$d/server.crt" ]; then
    { openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Clinic local MQTT CA $(date +%s%N)" -keyout "$d/ca.key" -out "$d/ca.crt" \
        -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" &&
      openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout "$d/server.key" -out "$d/server.csr" &&
      printf 'subjectAltName=DNS:localhost,IP:127.0.0.1\nextendedKeyUsage=serverAuth\n' >"$d/ext.cnf" &&
      openssl x509 -req -in "$d/server.csr" -CA "$d/ca.crt" -CAkey "$d/ca.key" -CAcreateserial -days 3650 \
        -extfile "$d/ext.cnf" -out "$d/server.crt"; } >"$d/openssl.log" 2>&1 || { cat "$d/openssl.log"; return 1; }
  fi
  cert-sync --quiet --user "$d/ca.crt" >/dev/null || return 1
  cat >"$d/mosquitto.conf" <<EOF
user root
allow_anonymous true
persistence false
listener $MQTT_TCP_PORT 127.0.0.1
listener $MQTT_PORT 127.0.0.1
socket_domain ipv4
protocol websockets
certfile $d/server.crt
keyfile $d/server.key
EOF
  # its own session, so that a test that restarts it does not take it down when the test ends
  up $MQTT_PORT || start_bg mosquitto setsid mosquitto -c "$d/mosquitto.conf"
  wait_port $MQTT_PORT 20
}

start() {
  # MariaDB with its own data folder
  if [ ! -d "$RUN/mariadb/mysql" ]; then
    mkdir -p "$RUN/mariadb"
    mariadb-install-db --no-defaults --datadir="$RUN/mariadb" --user=root --auth-root-authentication-method=normal >"$RUN/mariadb-install.log" 2>&1 || { cat "$RUN/mariadb-install.log"; return 1; }
  fi
  up $MARIADB_PORT || start_bg mariadb mariadbd --no-defaults --user=root --datadir="$RUN/mariadb" --socket="$RUN/mariadb.sock" \
    --port=$MARIADB_PORT --bind-address=127.0.0.1 --skip-name-resolve=0 --lower-case-table-names=1 \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --sql-mode=NO_BACKSLASH_ESCAPES,PIPES_AS_CONCAT,ANSI_QUOTES --pid-file="$RUN/mariadbd.pid"
  wait_port $MARIADB_PORT 60 || return 1

  # SQL Server stand-in. Started afresh, it first loads DAL/db/schema.sql into a new, empty
  # database Ixmenex (the one ixmenex.json names); while it runs, the database is left alone.
  local sqldll=$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
  [ -f "$sqldll" ] || dotnet build "$ROOT/stubs/SqlServer/SqlServer.csproj" -v q -nologo >"$RUN/sqlserver-build.log" 2>&1 \
    || { cat "$RUN/sqlserver-build.log"; return 1; }
  if ! up $SQLSERVER_PORT; then
    dotnet "$sqldll" --script "$ROOT/DAL/db/schema.sql" --database Ixmenex --recreate --mariadb-port $MARIADB_PORT >"$RUN/schema.log" 2>&1 \
      || { cat "$RUN/schema.log"; return 1; }
    mkdir -p "$RUN/data"
    mariadb --no-defaults -h127.0.0.1 -P$MARIADB_PORT -uroot Ixmenex -e "UPDATE SystemSettings SET DataStoragePath = '$RUN/data'" || return 1
    start_bg sqlserver dotnet "$sqldll" --port $SQLSERVER_PORT --user slbe --password slbe-local --mariadb-port $MARIADB_PORT
  fi
  wait_port $SQLSERVER_PORT 60 || return 1

  # CUPS with one queue, PDF (cups-pdf), the default printer: each job becomes a PDF in $RUN/pdf.
  mkdir -p "$RUN/pdf"
  sed -i "s|^Out .*|Out $RUN/pdf|" /etc/cups/cups-pdf.conf
  lpstat -r 2>/dev/null | grep -q "scheduler is running" || { start_bg cupsd cupsd -f; for _ in $(seq 1 50); do lpstat -r 2>/dev/null | grep -q "scheduler is running" && break; sleep 0.2; done; }
  lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null || return 1
  lpadmin -d PDF

  start_mqtt || return 1

  start_bg web python3 "$ROOT/stubs/web/server.py" $WEB_PORT
  start_bg smtp /usr/bin/python3 "$ROOT/stubs/smtp/sink.py" "$RUN/mail" $SMTP_PORT
  wait_port $WEB_PORT 20 && wait_port $SMTP_PORT 20
}

stop() {
  for s in smtp web sqlserver mosquitto cupsd; do stop_one $s; done
  [ -f "$RUN/mariadbd.pid" ] && kill "$(cat "$RUN/mariadbd.pid")" 2>/dev/null
  rm -f "$RUN/mariadb.pid"
  return 0
}

case "${1:-}" in
  start) start ;;
  restart-web) stop_one web; sleep 0.5; start_bg web python3 "$ROOT/stubs/web/server.py" $WEB_PORT; wait_port $WEB_PORT 20 ;;
  restart-mqtt) stop_one mosquitto; for _ in $(seq 1 50); do up $MQTT_PORT || break; sleep 0.2; done; start_mqtt ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop|restart-web|restart-mqtt" >&2; exit 2 ;;
esac
