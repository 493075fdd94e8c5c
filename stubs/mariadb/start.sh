#!/usr/bin/env bash
# Stand-in for the Bradaren ERP's Oracle server: starts MariaDB on 127.0.0.1:3306 (old_mode as
# MySQL Connector/NET 6.9 needs it), creates the database "bradaren", its user bradaren/bradaren
# and the five tables of schema.sql. Run as root; safe to run again.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --bind-address=127.0.0.1 --port=3306 --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS >/dev/null 2>&1 &)
  for i in $(seq 1 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 0.5; done
fi
mariadb -e "SET GLOBAL old_mode='UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS';
CREATE DATABASE IF NOT EXISTS bradaren DEFAULT CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'bradaren'@'127.0.0.1' IDENTIFIED BY 'bradaren';
CREATE USER IF NOT EXISTS 'bradaren'@'localhost' IDENTIFIED BY 'bradaren';
GRANT ALL ON bradaren.* TO 'bradaren'@'127.0.0.1';
GRANT ALL ON bradaren.* TO 'bradaren'@'localhost';"
mariadb bradaren < "$here/schema.sql"
echo "MariaDB ready: server=127.0.0.1;port=3306;database=bradaren;uid=bradaren;pwd=bradaren"
