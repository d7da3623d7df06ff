#!/usr/bin/env bash
# Installs the Debian packages the build, the services and the tests need, when they are missing.
set -eu
PKGS="mono-complete mariadb-server xvfb xauth python3-aiosmtpd mosquitto libreoffice-writer-nogui cups printer-driver-cups-pdf"
missing=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
