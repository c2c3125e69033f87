#!/bin/bash
# Stand-in for the Oracle server: a MariaDB server in sql_mode ORACLE,EMPTY_STRING_IS_NULL and
# NO_BACKSLASH_ESCAPES (a backslash in a literal is a plain character, as in Oracle), with
# lower-case table names, on 127.0.0.1 port 3310, data folder <repo>/.dbdata (git-ignored, socket
# in it), schema src/Schema/VERKEHRZK.sql, a stored function TO_NUMBER for Oracle's built-in and
# the login user hmapverk (password hmapverk) with all rights on VERKEHRZK.
# Usage: bash stubs/mariadb/mariadb-standin.sh   (safe to run again: a running server is kept)
# Stop:  mariadb-admin --no-defaults --socket=<repo>/.dbdata/mariadbd.sock shutdown
set -e
REPO="$(cd "$(dirname "$0")/../.." && pwd)"
DATA="$REPO/.dbdata"
SOCK="$DATA/mariadbd.sock"
PORT=3310

if ! mariadb-admin --no-defaults --socket="$SOCK" -uroot status >/dev/null 2>&1; then
    if [ ! -d "$DATA/db/mysql" ]; then
        mkdir -p "$DATA/db"
        mariadb-install-db --no-defaults --user=root --datadir="$DATA/db" \
            --lower-case-table-names=1 --auth-root-authentication-method=socket >"$DATA/install.log" 2>&1
    fi
    setsid mariadbd --no-defaults --user=root --datadir="$DATA/db" --socket="$SOCK" \
        --pid-file="$DATA/mariadbd.pid" --log-error="$DATA/mariadbd.err" \
        --bind-address=127.0.0.1 --port=$PORT --skip-name-resolve \
        --lower-case-table-names=1 --sql-mode=ORACLE,EMPTY_STRING_IS_NULL,NO_BACKSLASH_ESCAPES \
        </dev/null >/dev/null 2>&1 &
    for i in $(seq 1 60); do
        mariadb-admin --no-defaults --socket="$SOCK" -uroot status >/dev/null 2>&1 && break
        sleep 1
    done
    mariadb-admin --no-defaults --socket="$SOCK" -uroot status >/dev/null \
        || { echo "mariadbd did not start, see $DATA/mariadbd.err" >&2; exit 1; }
fi

mariadb --no-defaults --socket="$SOCK" -uroot < "$REPO/src/Schema/VERKEHRZK.sql"
mariadb --no-defaults --socket="$SOCK" -uroot <<'SQL'
SET sql_mode = '';
CREATE OR REPLACE FUNCTION VERKEHRZK.TO_NUMBER(s VARCHAR(4000)) RETURNS DOUBLE DETERMINISTIC
    RETURN CAST(s AS DOUBLE);
CREATE USER IF NOT EXISTS 'hmapverk'@'127.0.0.1' IDENTIFIED BY 'hmapverk';
GRANT ALL PRIVILEGES ON VERKEHRZK.* TO 'hmapverk'@'127.0.0.1';
SQL
echo "MariaDB stand-in on 127.0.0.1:$PORT (data $DATA)"
