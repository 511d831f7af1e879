#!/usr/bin/env bash
# Creates the shop's database and its user with the values of src/app.config, loads db/schema.sql,
# and makes the stand-in for the web host's database (stubs/webhost.sql). Run again to start afresh.
# Needs a running MariaDB that this user may administer (root, through the socket).
set -euo pipefail
cd "$(dirname "$0")/.."
setting() { sed -n "/name=\"$1\"/{n;s/.*<value>\(.*\)<\/value>.*/\1/p}" src/app.config; }
db=$(setting db_name) user=$(setting db_user) pwd=$(setting db_pwd)
mariadb <<SQL
DROP DATABASE IF EXISTS \`$db\`;
CREATE DATABASE \`$db\` CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$pwd';
GRANT ALL ON \`$db\`.* TO '$user'@'localhost';
SQL
mariadb "$db" < db/schema.sql
mariadb < stubs/webhost.sql
