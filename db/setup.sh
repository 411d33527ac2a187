#!/usr/bin/env bash
# Installs what is missing (MariaDB, unixODBC, MariaDB Connector/ODBC), starts MariaDB, and creates
# the database and user of the default connection string with db/schema.sql and the costing
# stand-in's table. Run as root; it can be run again.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mysqld_safe >/dev/null || ! odbcinst -q -d -n "MariaDB Unicode" >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server unixodbc odbc-mariadb >/dev/null
fi
if ! mysqladmin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --user=mysql >/dev/null 2>&1 &)
  for _ in $(seq 60); do mysqladmin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "CREATE DATABASE IF NOT EXISTS stockcard;
  CREATE USER IF NOT EXISTS 'stockcard'@'localhost' IDENTIFIED BY 'stockcard';
  GRANT ALL ON stockcard.* TO 'stockcard'@'localhost';"
mysql stockcard < db/schema.sql
mysql stockcard < stubs/MaterialStdPrice.sql
