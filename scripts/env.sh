# Ports of the local services (sourced by the scripts).
MARIADB_PORT=${MARIADB_PORT:-3307}
SQLSERVER_PORT=${SQLSERVER_PORT:-1433}
WEB_PORT=${WEB_PORT:-8765}
SMTP_PORT=${SMTP_PORT:-2525}
MQTT_PORT=${MQTT_PORT:-8884}          # mosquitto, MQTT over websockets with TLS (wss)
MQTT_TCP_PORT=${MQTT_TCP_PORT:-18830}  # mosquitto's plain listener (2.0.11 starts none with websockets alone)
export MONO_IOMAP=all
