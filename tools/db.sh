#!/bin/bash
# Installs and starts MariaDB when missing, makes the autoprov user, and creates each database
# named with src/schema.sql: anew with --fresh, else only when it is missing.
set -e
cd "$(dirname "$0")/.."
fresh=0; [ "$1" = --fresh ] && { fresh=1; shift; }
if ! command -v mysqld >/dev/null; then
  apt-get update && apt-get install -y --no-install-recommends mariadb-server
fi
if ! mysqladmin ping --silent >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || (mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do mysqladmin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
for host in localhost 127.0.0.1; do
  mysql -e "CREATE USER IF NOT EXISTS 'autoprov'@'$host' IDENTIFIED BY 'autoprov'; GRANT ALL ON \`autoprov%\`.* TO 'autoprov'@'$host';"
done
for db in "$@"; do
  [ $fresh = 1 ] && mysql -e "DROP DATABASE IF EXISTS \`$db\`"
  if ! mysql -e "USE \`$db\`" 2>/dev/null; then
    mysql -e "CREATE DATABASE \`$db\`" && mysql "$db" < src/schema.sql
  fi
done
