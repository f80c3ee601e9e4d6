#!/bin/bash
# Stand-in for the Oracle server: a private MariaDB server with sql_mode=ORACLE (and, as in Oracle,
# no backslash escapes in string literals), reached through
# unixODBC (driver "MariaDB Unicode"). Starts it if it is not running, then (re)loads database esfa:
# oracle_shim.sql, then ../../001_wabosender/db/schema.sql and the other *.sql there in name order,
# when the database is new.
# Usage: start.sh [--reset]   (--reset drops database esfa first)
# Env: DB_DIR (default /tmp/esfa-mariadb), DB_PORT (default 3306). Prints the ODBC connection string;
# its Option 67108867 is 3 plus MULTI_STATEMENTS, without which Connector/ODBC 3.1 takes an anonymous
# "begin p1; p2; end;" block for a batch and crashes in SQLMoreResults.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=${DB_DIR:-/tmp/esfa-mariadb}
port=${DB_PORT:-3306}
sock=$dir/mariadb.sock

sql() { mariadb --no-defaults --user=root --socket="$sock" "$@"; }
up() { mariadb-admin --no-defaults --user=root --socket="$sock" ping >/dev/null 2>&1; }

if ! up; then
    if [ ! -d "$dir/data/mysql" ]; then
        mkdir -p "$dir/data"
        mariadb-install-db --no-defaults --user=root --datadir="$dir/data" --lower-case-table-names=1 \
            --skip-test-db >"$dir/install.log" 2>&1 || { cat "$dir/install.log" >&2; exit 1; }
    fi
    setsid mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$sock" \
        --pid-file="$dir/mariadbd.pid" --log-error="$dir/error.log" --bind-address=127.0.0.1 \
        --port="$port" --skip-name-resolve --sql-mode=ORACLE,STRICT_TRANS_TABLES,NO_BACKSLASH_ESCAPES --lower-case-table-names=1 \
        --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci </dev/null >/dev/null 2>&1 &
    pid=$!
    for i in $(seq 60); do
        up && break
        kill -0 "$pid" 2>/dev/null || break
        sleep 1
    done
    up || { echo "MariaDB did not start, see $dir/error.log:" >&2; tail -n 20 "$dir/error.log" >&2; exit 1; }
fi

if [ "$1" = "--reset" ]; then
    sql -e "DROP DATABASE IF EXISTS esfa"
fi
fresh=$(sql -N -e "SELECT COUNT(*) = 0 FROM information_schema.schemata WHERE schema_name = 'esfa'")
sql <<'SQL'
CREATE DATABASE IF NOT EXISTS esfa;
CREATE USER IF NOT EXISTS 'esfa'@'127.0.0.1' IDENTIFIED BY 'esfa';
CREATE USER IF NOT EXISTS 'esfa'@'localhost' IDENTIFIED BY 'esfa';
GRANT ALL PRIVILEGES ON esfa.* TO 'esfa'@'127.0.0.1';
GRANT ALL PRIVILEGES ON esfa.* TO 'esfa'@'localhost';
SQL

load() { sql esfa <"$1" || { echo "loading $1 failed" >&2; exit 1; }; }
db=$here/../../001_wabosender/db
if [ "$fresh" = 1 ]; then load "$here/oracle_shim.sql"; fi
if [ "$fresh" = 1 ] && [ -d "$db" ]; then
    if [ -f "$db/schema.sql" ]; then load "$db/schema.sql"; fi
    for f in "$db"/*.sql; do
        if [ -f "$f" ] && [ "$(basename "$f")" != schema.sql ]; then load "$f"; fi
    done
fi

port=$(sql -N -e "SELECT @@port")
echo "Server=127.0.0.1;Driver={MariaDB Unicode};Database=esfa;Port=$port;User=esfa;Password=esfa;Option=67108867"
