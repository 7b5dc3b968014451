#!/usr/bin/env bash
# Starts the database that stands in for SQL Server: a MariaDB server of its own on a fresh data
# folder (loopback only), the database loaded from src/Database/*.sql, and the TDS stand-in
# (stubs/TdsServer, built beforehand by `dotnet build`) in front of it.
# Settings come from the environment; source this script to keep the exported values.
set -euo pipefail
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"

export ZV_DB_NAME="${ZV_DB_NAME:-zenravia}"
export ZV_DB_USER="${ZV_DB_USER:-zenravia}"
export ZV_DB_PASSWORD="${ZV_DB_PASSWORD:-zenravia}"
export ZV_MARIADB_PORT="${ZV_MARIADB_PORT:-13306}"
export ZV_TDS_PORT="${ZV_TDS_PORT:-14330}"
DATA="${ZV_DATA_DIR:-${TMPDIR:-/tmp}/zenravia-db}"
SOCK="$DATA/mariadb.sock"

# Stop what an earlier run of this script left running, then start afresh.
for pidfile in "$DATA/tds.pid" "$DATA/mariadb.pid"; do
    if [ -f "$pidfile" ]; then kill "$(cat "$pidfile")" 2>/dev/null || true; fi
done
for _ in $(seq 50); do
    [ -S "$SOCK" ] || break
    sleep 0.2
done
rm -rf "$DATA"
mkdir -p "$DATA"

mariadb-install-db --no-defaults --datadir="$DATA/data" --user="$(id -un)" \
    --auth-root-authentication-method=socket --skip-test-db > "$DATA/install.log" 2>&1
mariadbd --no-defaults --datadir="$DATA/data" --user="$(id -un)" --socket="$SOCK" \
    --pid-file="$DATA/mariadb.pid" --log-error="$DATA/mariadb.err" \
    --bind-address=127.0.0.1 --port="$ZV_MARIADB_PORT" --skip-name-resolve \
    --lower-case-table-names=1 --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --sql-mode=STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION,NO_BACKSLASH_ESCAPES \
    --max-connections=1000 > /dev/null 2>&1 &
for _ in $(seq 100); do
    mariadb-admin --no-defaults --socket="$SOCK" -u"$(id -un)" ping > /dev/null 2>&1 && break
    sleep 0.2
done

mariadb --no-defaults --socket="$SOCK" -u"$(id -un)" <<SQL
CREATE DATABASE \`$ZV_DB_NAME\` CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER '$ZV_DB_USER'@'127.0.0.1' IDENTIFIED BY '$ZV_DB_PASSWORD';
GRANT ALL ON \`$ZV_DB_NAME\`.* TO '$ZV_DB_USER'@'127.0.0.1';
SQL
for f in "$ROOT"/src/Database/*.sql; do
    mariadb --no-defaults --socket="$SOCK" -u"$(id -un)" "$ZV_DB_NAME" < "$f"
done

MONO_IOMAP=all mono "$ROOT/stubs/TdsServer/bin/Debug/net48/TdsServer.exe" > "$DATA/tds.log" 2>&1 &
echo $! > "$DATA/tds.pid"
for _ in $(seq 100); do
    (exec 3<>"/dev/tcp/127.0.0.1/$ZV_TDS_PORT") 2>/dev/null && break
    sleep 0.2
done

echo "MariaDB on 127.0.0.1:$ZV_MARIADB_PORT, SQL Server stand-in on 127.0.0.1,$ZV_TDS_PORT, database $ZV_DB_NAME"
