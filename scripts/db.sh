#!/usr/bin/env bash
# Private MariaDB on loopback for the tests and for running the programs by hand.
#   scripts/db.sh start   -> starts it (if not running), loads the schemas, writes odbc.ini
#   scripts/db.sh stop
# Then: source "$DB_DIR/env"  (sets ODBCINI, ODBCSYSINI, DB_PORT, MYSQL_CONEXAO)
set -eu
ROOT=$(cd "$(dirname "$0")/.." && pwd)
DB_DIR=${DB_DIR:-/tmp/enterprise-db}
DB_PORT=${DB_PORT:-33061}
SOCK=$DB_DIR/mysqld.sock
cmd=${1:-start}

if [ "$cmd" = stop ]; then
  [ -f "$DB_DIR/mysqld.pid" ] && kill "$(cat "$DB_DIR/mysqld.pid")" 2>/dev/null || true
  exit 0
fi

mkdir -p "$DB_DIR"
if ! mysqladmin --socket="$SOCK" -uroot ping >/dev/null 2>&1; then
  if [ ! -d "$DB_DIR/data/mysql" ]; then
    mysql_install_db --no-defaults --datadir="$DB_DIR/data" --auth-root-authentication-method=normal --user=root >"$DB_DIR/install.log" 2>&1
  fi
  mysqld --no-defaults --user=root --datadir="$DB_DIR/data" --socket="$SOCK" --port="$DB_PORT" \
    --bind-address=127.0.0.1 --pid-file="$DB_DIR/mysqld.pid" --lower_case_table_names=1 \
    --sql-mode="" --character-set-server=utf8mb4 >"$DB_DIR/mysqld.log" 2>&1 &
  for _ in $(seq 60); do mysqladmin --socket="$SOCK" -uroot ping >/dev/null 2>&1 && break; sleep 1; done
  mysql --socket="$SOCK" -uroot -e "CREATE USER IF NOT EXISTS 'jr'@'127.0.0.1' IDENTIFIED BY 'jr'; GRANT ALL ON *.* TO 'jr'@'127.0.0.1'; FLUSH PRIVILEGES;"
fi

for banco in ecf raltero; do
  mysql --socket="$SOCK" -uroot -e "DROP DATABASE IF EXISTS $banco; CREATE DATABASE $banco CHARACTER SET utf8mb4;"
  for f in "$ROOT"/*/sql/$banco.sql; do
    [ -f "$f" ] && mysql --socket="$SOCK" -uroot "$banco" < "$f"
  done
done

DRIVER=$(find /usr/lib -name libmaodbc.so 2>/dev/null | head -1)
cat >"$DB_DIR/odbcinst.ini" <<INI
[MariaDB]
Driver=$DRIVER
INI
cat >"$DB_DIR/odbc.ini" <<INI
[ECF]
Driver=$DRIVER
SERVER=127.0.0.1
PORT=$DB_PORT
DATABASE=ecf
USER=jr
PASSWORD=jr

[RALTERO]
Driver=$DRIVER
SERVER=127.0.0.1
PORT=$DB_PORT
DATABASE=raltero
USER=jr
PASSWORD=jr
INI
cat >"$DB_DIR/env" <<INI
export ODBCINI=$DB_DIR/odbc.ini ODBCSYSINI=$DB_DIR DB_PORT=$DB_PORT
export MYSQL_CONEXAO="Server=127.0.0.1;Port=$DB_PORT;Database=raltero;Uid=jr;Pwd=jr;SslMode=None"
INI
echo "MariaDB on 127.0.0.1:$DB_PORT; source $DB_DIR/env"
