#!/usr/bin/env bash
# Brings up the MariaDB that the library's tests and its example run against, on this machine:
# installs Debian's mariadb-server when it is missing, starts it on 127.0.0.1 with
# lower_case_table_names=1 (the SQL mixes the case of table names) unless it already runs so, and
# creates afresh the ticket database (src/Schema/ticket.sql), the ERP database that stands in for
# another program (stubs/ERP/erp.sql) and the local user telvimex.
set -euo pipefail
cd "$(dirname "$0")/.."
SUDO=""
[ "$(id -u)" -ne 0 ] && SUDO="sudo"

if ! command -v mariadbd >/dev/null 2>&1; then
  $SUDO apt-get update -qq
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -qq mariadb-server >/dev/null
fi

printf '[mysqld]\nlower_case_table_names=1\nbind-address=127.0.0.1\n' |
  $SUDO tee /etc/mysql/mariadb.conf.d/99-telvimex.cnf >/dev/null

einstellung() { $SUDO mariadb -N -e "select @@lower_case_table_names" 2>/dev/null || true; }

if [ "$(einstellung)" != "1" ]; then
  if [ -n "$(einstellung)" ]; then
    $SUDO mariadb-admin shutdown
  fi
  $SUDO mkdir -p /run/mysqld
  $SUDO chown mysql:mysql /run/mysqld
  $SUDO setsid mariadbd-safe >/dev/null 2>&1 < /dev/null &
  for _ in $(seq 60); do
    [ "$(einstellung)" = "1" ] && break
    sleep 1
  done
  [ "$(einstellung)" = "1" ] || { echo "MariaDB did not start" >&2; exit 1; }
fi

$SUDO mariadb <<'SQL'
DROP DATABASE IF EXISTS telvimex;
DROP DATABASE IF EXISTS telvimex_erp;
CREATE DATABASE telvimex CHARACTER SET utf8mb4;
CREATE DATABASE telvimex_erp CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'telvimex'@'localhost' IDENTIFIED BY 'telvimex';
CREATE USER IF NOT EXISTS 'telvimex'@'127.0.0.1' IDENTIFIED BY 'telvimex';
GRANT ALL ON telvimex.* TO 'telvimex'@'localhost', 'telvimex'@'127.0.0.1';
GRANT ALL ON telvimex_erp.* TO 'telvimex'@'localhost', 'telvimex'@'127.0.0.1';
SQL
$SUDO mariadb telvimex < src/Schema/ticket.sql
$SUDO mariadb telvimex_erp < stubs/ERP/erp.sql
echo "MariaDB is up: databases telvimex and telvimex_erp, user telvimex"
