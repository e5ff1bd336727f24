#!/usr/bin/env bash
# Sets up the local database that stands in for a company's server: installs MariaDB, unixODBC
# and the MariaDB ODBC driver, registers that driver under the name that the library's
# connection string asks for, starts the server, and creates the company database, its user
# and its tables. Run as root; running it again changes nothing.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
: "${M2_DB_PORT:=3306}" "${M2_DB_USER:=m2}" "${M2_DB_PASS:=m2}" "${M2_COMPANY_ID:=1}"
db="lorlenexM2_${M2_COMPANY_ID}"
driver="MySQL ODBC 5.3 ANSI Driver"

if ! dpkg -s mariadb-server unixodbc odbc-mariadb >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server unixodbc odbc-mariadb
fi

if ! grep -qF "[$driver]" /etc/odbcinst.ini 2>/dev/null; then
  lib=$(dpkg -L odbc-mariadb | grep '/libmaodbc\.so$' | head -n 1)
  printf '\n[%s]\nDescription=MariaDB Connector/ODBC\nDriver=%s\n' "$driver" "$lib" >> /etc/odbcinst.ini
fi

if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start || { (mariadbd-safe --port="$M2_DB_PORT" >/dev/null 2>&1 &); }
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi

mariadb <<SQL
CREATE DATABASE IF NOT EXISTS \`$db\`;
CREATE USER IF NOT EXISTS '$M2_DB_USER'@'localhost' IDENTIFIED BY '$M2_DB_PASS';
CREATE USER IF NOT EXISTS '$M2_DB_USER'@'127.0.0.1' IDENTIFIED BY '$M2_DB_PASS';
GRANT ALL ON \`$db\`.* TO '$M2_DB_USER'@'localhost', '$M2_DB_USER'@'127.0.0.1';
SQL
mariadb "$db" < "$here/schema.sql"
echo "setup: $db ready on port $M2_DB_PORT for user $M2_DB_USER"
