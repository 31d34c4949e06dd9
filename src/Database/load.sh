#!/usr/bin/env bash
# Creates the two databases the code names, AWCargoWebHS and AWCargoWebZT, with the same tables,
# and loads into each tables/*.sql (one file a table), functions/*.sql (stored functions), then the
# *.sql files here (system tables and seed rows), each group in name order. MariaDB must be running with the
# settings in README (sql_mode=MSSQL, lower_case_table_names=1). Socket: $FENNOZA_SOCKET.
set -e
cd "$(dirname "$0")"
sock=${FENNOZA_SOCKET:-/run/mysqld/mysqld.sock}
for db in AWCargoWebHS AWCargoWebZT; do
  mariadb -S "$sock" -u root -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db CHARACTER SET utf8mb4"
  cat tables/*.sql functions/*.sql *.sql 2>/dev/null | sed "s/@@DB@@/$db/g" | mariadb -S "$sock" -u root "$db"
done
