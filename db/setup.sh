#!/bin/bash
# Starts MariaDB on 127.0.0.1, creates the user and the database "allsports" from db/schema.sql
# and installs the two ODBC data sources of db/odbc.ini.
set -euo pipefail
cd "$(dirname "$0")"
if ! mysqladmin ping --silent 2>/dev/null; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql -uroot <<'SQL'
CREATE USER IF NOT EXISTS 'allsports'@'localhost' IDENTIFIED BY 'allsports';
CREATE USER IF NOT EXISTS 'allsports'@'127.0.0.1' IDENTIFIED BY 'allsports';
GRANT ALL PRIVILEGES ON *.* TO 'allsports'@'localhost';
GRANT ALL PRIVILEGES ON *.* TO 'allsports'@'127.0.0.1';
DROP DATABASE IF EXISTS allsports;
CREATE DATABASE allsports DEFAULT CHARACTER SET utf8mb4;
SQL
mysql -uroot allsports < schema.sql
odbcinst -i -s -l -f odbc.ini
