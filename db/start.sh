#!/usr/bin/env bash
# Starts the database server that the reports and tests use: MariaDB from Debian's packages stands in
# for the shop's MySQL 5, with its settings (case-insensitive table names, non-strict sql-mode, utf8mb4).
# Makes a fresh data directory, creates the database and loads db/schema.sql into it, then any SQL files
# named as arguments (bash db/start.sh tests/seed.sql loads the tests' sample rows).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
datadir=${REPORT_DB_DATADIR:-/tmp/reportmodule-mariadb}
port=${REPORT_DB_PORT:-3307}
database=${REPORT_DB_NAME:-shop}

if ! command -v mariadbd >/dev/null 2>&1 && ! command -v mysqld >/dev/null 2>&1; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
server=$(command -v mariadbd || command -v mysqld)
client() { mariadb --no-defaults -uroot --socket="$datadir/mariadb.sock" "$@"; }

if [ -f "$datadir/mariadb.pid" ]; then
    kill "$(cat "$datadir/mariadb.pid")" 2>/dev/null || true
    sleep 2
fi
rm -rf "$datadir"
mkdir -p "$datadir"
mariadb-install-db --no-defaults --user=root --datadir="$datadir/data" --auth-root-authentication-method=normal \
    --lower-case-table-names=1 >"$datadir/install.log" 2>&1

"$server" --no-defaults --user=root --datadir="$datadir/data" --socket="$datadir/mariadb.sock" \
    --pid-file="$datadir/mariadb.pid" --bind-address=127.0.0.1 --port="$port" \
    --lower-case-table-names=1 --sql-mode='' --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    >"$datadir/server.log" 2>&1 &

for _ in $(seq 1 60); do
    client -e 'select 1' >/dev/null 2>&1 && break
    sleep 1
done
client -e 'select 1' >/dev/null || { cat "$datadir/server.log"; exit 1; }
client -e "DROP DATABASE IF EXISTS \`$database\`; CREATE DATABASE \`$database\` CHARACTER SET utf8mb4;"
client "$database" <"$here/schema.sql"
for extra in "$@"; do
    client "$database" <"$extra"
done
echo "database $database ready on 127.0.0.1:$port"
