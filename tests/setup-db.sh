#!/usr/bin/env bash
# Installs MariaDB where it is missing (as root), starts it and makes the database "pos" anew from src/schema.sql.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mariadbd >/dev/null && [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
service mariadb start
mariadb -e "DROP DATABASE IF EXISTS pos; CREATE DATABASE pos;
  CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO 'pos'@'localhost';"
mariadb pos < src/schema.sql
