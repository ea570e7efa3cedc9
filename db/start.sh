#!/bin/bash
# Starts Debian's MariaDB on 127.0.0.1:3306 with a data folder of its own, creates the
# framework database and its user, and loads schema.sql. Safe to run again.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"
data="${FRAMEWORK_DB_DATA:-/var/tmp/framework-mariadb}"
sock="$data/mysqld.sock"

if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
    if [ ! -d "$data/mysql" ]; then
        mkdir -p "$data"
        chown mysql:mysql "$data"
        mariadb-install-db --user=mysql --datadir="$data" --auth-root-authentication-method=socket >/dev/null
    fi
    setsid mysqld --user=mysql --datadir="$data" --socket="$sock" --pid-file="$data/mysqld.pid" \
        --bind-address=127.0.0.1 --port=3306 --log-error="$data/error.log" </dev/null >/dev/null 2>&1 &
    for _ in $(seq 60); do
        mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break
        sleep 1
    done
fi

mariadb --socket="$sock" <<'SQL'
CREATE DATABASE IF NOT EXISTS framework;
CREATE USER IF NOT EXISTS 'framework'@'127.0.0.1' IDENTIFIED BY 'framework';
GRANT ALL PRIVILEGES ON framework.* TO 'framework'@'127.0.0.1';
SQL
mariadb --socket="$sock" framework < "$here/schema.sql"
echo "MariaDB is up on 127.0.0.1:3306, database framework"
