#!/usr/bin/env bash
# Builds and tests TAPuntoGClave: installs Mono and MariaDB where missing, starts MariaDB,
# creates the central, server and terminal databases with their schemas, runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
export PATH="$PATH:/usr/sbin:/sbin"

if ! command -v mono >/dev/null || [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mariadb-server
fi
mariadb-admin ping --silent 2>/dev/null || service mariadb start

bases() {
  for db in tap_central:servidor tap_servidor:servidor tap_cliente:cliente; do
    mariadb -e "DROP DATABASE IF EXISTS ${db%%:*}; CREATE DATABASE ${db%%:*};
      CREATE USER IF NOT EXISTS 'tap'@'localhost' IDENTIFIED BY 'tap';
      GRANT ALL ON ${db%%:*}.* TO 'tap'@'localhost';"
    mariadb "${db%%:*}" < "src/sql/${db##*:}.sql"
  done
}

bases
MONO_IOMAP=all dotnet test tests/TAPuntoGClave.Tests
bases   # the example starts from empty databases
