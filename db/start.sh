#!/usr/bin/env bash
# Installs MariaDB (Debian's mariadb-server) when it is missing, starts it in its own data folder on
# 127.0.0.1, makes the database and its user, then loads db/schema.sql and any .sql files named as arguments.
# Settings: CHECKSUMMARY_DB_PORT (default 3307), CHECKSUMMARY_DB_DIR (default /tmp/checksummary-mariadb).
# It can be run again: a running server is kept, and the schema only makes the tables that are missing.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${CHECKSUMMARY_DB_PORT:-3307}
dir=${CHECKSUMMARY_DB_DIR:-/tmp/checksummary-mariadb}
sock=$dir/mariadb.sock

if ! command -v mariadbd >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends mariadb-server >/dev/null
fi

if ! mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$dir/data/mysql" ]; then
    mkdir -p "$dir"
    mariadb-install-db --no-defaults --datadir="$dir/data" --user=root --auth-root-authentication-method=socket >"$dir/install.log"
  fi
  setsid mariadbd --no-defaults --datadir="$dir/data" --socket="$sock" --pid-file="$dir/mariadb.pid" \
    --bind-address=127.0.0.1 --port="$port" --lower-case-table-names=1 --user=root \
    --log-error="$dir/error.log" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi

mariadb --no-defaults --socket="$sock" -uroot -e "CREATE DATABASE IF NOT EXISTS checksummary;
  CREATE USER IF NOT EXISTS 'report'@'127.0.0.1' IDENTIFIED BY 'report';
  GRANT ALL ON checksummary.* TO 'report'@'127.0.0.1';"
for file in "$here/schema.sql" "$@"; do
  mariadb --no-defaults --socket="$sock" -uroot checksummary <"$file"
done
