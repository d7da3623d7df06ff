# Ports of the local services (sourced by the scripts).
MARIADB_PORT=${MARIADB_PORT:-3307}
SQLSERVER_PORT=${SQLSERVER_PORT:-1433}
WEB_PORT=${WEB_PORT:-8765}
SMTP_PORT=${SMTP_PORT:-2525}
export MONO_IOMAP=all
