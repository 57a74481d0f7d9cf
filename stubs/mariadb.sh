#!/usr/bin/env bash
# MariaDB stand-in for the Oracle / SQL Server database the code targets.
# MariaDB runs with sql_mode=ORACLE, so the Oracle dialect of the SQL (DsnFiType = 2) works.
# Installs mariadb-server when missing, initialises a data directory, starts the server on
# 127.0.0.1:3306 when it is not already answering, creates the database ($1, default WEBMONITOR)
# and the user wm/wm, then (re)creates the schema from src/WEBMONITOR.sql and stubs/oracle.sql.
# Connection string: Server=127.0.0.1;Port=3306;Database=WEBMONITOR;User ID=wm;Password=wm
set -euo pipefail

DB="${1:-WEBMONITOR}"
DIR="${WEBMONITOR_DBDIR:-/tmp/webmonitor-mariadb}"
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
SOCK="$DIR/mysqld.sock"
export DEBIAN_FRONTEND=noninteractive

if ! command -v mariadbd >/dev/null && ! command -v mysqld >/dev/null \
   && [ ! -x /usr/sbin/mariadbd ] && [ ! -x /usr/sbin/mysqld ]; then
  SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
  $SUDO apt-get update </dev/null
  $SUDO apt-get install -y --no-install-recommends mariadb-server mariadb-client </dev/null
  # The package may start its own server on 3306: this script runs its own instead.
  $SUDO service mariadb stop </dev/null >/dev/null 2>&1 || true
fi
export PATH="$PATH:/usr/sbin:/usr/bin"
SERVER="$(command -v mariadbd || command -v mysqld)"
INSTALL_DB="$(command -v mariadb-install-db || command -v mysql_install_db)"
CLIENT="$(command -v mariadb || command -v mysql)"
ADMIN="$(command -v mariadb-admin || command -v mysqladmin)"
USER_OPT=""; [ "$(id -u)" -eq 0 ] && USER_OPT="--user=root"

answering() { "$ADMIN" --protocol=TCP -h127.0.0.1 -P3306 -uwm -pwm ping >/dev/null 2>&1 \
      || "$ADMIN" --socket="$SOCK" -uroot ping >/dev/null 2>&1; }

if ! answering; then
  if [ ! -d "$DIR/mysql" ]; then
    mkdir -p "$DIR"
    "$INSTALL_DB" --no-defaults $USER_OPT --datadir="$DIR" --lower-case-table-names=1 \
      --auth-root-authentication-method=normal --skip-test-db >"$DIR/install.log" 2>&1
  fi
  nohup "$SERVER" --no-defaults $USER_OPT --datadir="$DIR" --socket="$SOCK" --pid-file="$DIR/mysqld.pid" \
    --log-error="$DIR/error.log" --lower-case-table-names=1 --sql-mode=ORACLE \
    --bind-address=127.0.0.1 --port=3306 </dev/null >/dev/null 2>&1 &
  for _ in $(seq 60); do answering && break; sleep 1; done
  answering || { echo "MariaDB did not start, see $DIR/error.log" >&2; tail -20 "$DIR/error.log" >&2; exit 1; }
fi

# As root through the socket when the server is ours, else as wm over TCP.
if "$ADMIN" --socket="$SOCK" -uroot ping >/dev/null 2>&1; then
  SQL=("$CLIENT" --socket="$SOCK" -uroot)
  "${SQL[@]}" </dev/null -e "
    DROP DATABASE IF EXISTS \`$DB\`; CREATE DATABASE \`$DB\` CHARACTER SET utf8mb4;
    CREATE USER IF NOT EXISTS 'wm'@'127.0.0.1' IDENTIFIED BY 'wm';
    CREATE USER IF NOT EXISTS 'wm'@'localhost' IDENTIFIED BY 'wm';
    GRANT ALL PRIVILEGES ON \`$DB\`.* TO 'wm'@'127.0.0.1';
    GRANT ALL PRIVILEGES ON \`$DB\`.* TO 'wm'@'localhost';
    FLUSH PRIVILEGES;"
else
  SQL=("$CLIENT" --protocol=TCP -h127.0.0.1 -P3306 -uwm -pwm)
  "${SQL[@]}" </dev/null -e "DROP DATABASE IF EXISTS \`$DB\`; CREATE DATABASE \`$DB\` CHARACTER SET utf8mb4;"
fi
"${SQL[@]}" "$DB" <"$ROOT/src/WEBMONITOR.sql"
"${SQL[@]}" "$DB" <"$ROOT/stubs/oracle.sql"
echo "MariaDB stand-in ready: Server=127.0.0.1;Port=3306;Database=$DB;User ID=wm;Password=wm"
