#!/usr/bin/env bash
# Sets up the POS database on this machine (as root; safe to run twice):
# MariaDB with lower_case_table_names=1, database and user pos/pos, the schema.
set -euo pipefail
cd "$(dirname "$0")"
if ! dpkg -s mariadb-server odbc-mariadb unixodbc >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server odbc-mariadb unixodbc
fi
cp pos.cnf /etc/mysql/mariadb.conf.d/99-pos.cnf
service mariadb restart
mariadb -e "CREATE DATABASE IF NOT EXISTS pos;
CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
GRANT ALL ON pos.* TO 'pos'@'localhost';"
mariadb pos < schema.sql
