#!/usr/bin/env bash
# Installs MariaDB where it is missing, starts it, creates the database and its user, and loads
# schema.sql and data.sql into a fresh database. Names: OM_DB, OM_DBUSER, OM_DBPASS (defaults below,
# as in the .config files of src/OMRun and tests).
set -e
cd "$(dirname "$0")"
DB=${OM_DB:-omdeposits}; DBUSER=${OM_DBUSER:-omdep}; DBPASS=${OM_DBPASS:-omdep}
if ! command -v mariadbd >/dev/null && ! command -v mysqld >/dev/null && [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  /etc/init.d/mariadb start
fi
mariadb -uroot <<SQL
DROP DATABASE IF EXISTS $DB;
CREATE DATABASE $DB CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$DBUSER'@'localhost' IDENTIFIED BY '$DBPASS';
GRANT ALL ON $DB.* TO '$DBUSER'@'localhost';
SQL
mariadb -uroot "$DB" < schema.sql
mariadb -uroot "$DB" < data.sql
echo "database $DB ready"
