#!/usr/bin/env bash
# Installs, from Debian's packages, what the program and its tests need here: Mono (with Windows
# Forms), Xvfb, PostgreSQL for the SQL Server stand-in, and unixODBC with PostgreSQL's ODBC driver.
# Does nothing when they are there. Run it as root.
set -euo pipefail
pacotes="mono-complete xvfb xauth postgresql openssl unixodbc odbc-postgresql fonts-dejavu-core"
if ! dpkg -s $pacotes >/dev/null 2>&1; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq $pacotes >/dev/null
fi
