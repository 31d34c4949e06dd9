#!/usr/bin/env bash
# Creates the two databases the code names, AWCargoWebHS and AWCargoWebZT, with the same tables,
# and loads every *.sql file here into each, in name order. MariaDB must be running with the
# settings in README (sql_mode=MSSQL, lower_case_table_names=1). Socket: $FENNOZA_SOCKET.
set -e
cd "$(dirname "$0")"
sock=${FENNOZA_SOCKET:-/run/mysqld/mysqld.sock}
for db in AWCargoWebHS AWCargoWebZT; do
  mariadb -S "$sock" -u root -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db CHARACTER SET utf8mb4"
  cat *.sql | sed "s/@@DB@@/$db/g" | mariadb -S "$sock" -u root "$db"
done
