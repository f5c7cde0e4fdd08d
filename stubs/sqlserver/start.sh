#!/usr/bin/env bash
# Starts the SQL Server stand-in: a private MariaDB instance (created on first start) that does
# the work, then the TDS front end (this folder's program) on 127.0.0.1. Settings:
#   SQLSTUB_PASSWORD  the password that user sa must give (default Sanchay@123)
#   SQLSTUB_PORT      the port the front end listens on (default 1433)
#   SQLSTUB_DIR       where MariaDB keeps its data, socket and log (default /tmp/sqlserver-stub)
# "start.sh stop" stops both; "start.sh load FILE..." runs T-SQL scripts (batches split by GO).
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=${SQLSTUB_DIR:-/tmp/sqlserver-stub}
port=${SQLSTUB_PORT:-1433}
password=${SQLSTUB_PASSWORD:-Sanchay@123}
sock=$dir/mysqld.sock

if [ "$1" = stop ]; then
  [ -f "$dir/front.pid" ] && kill "$(cat "$dir/front.pid")" 2>/dev/null || true
  [ -f "$dir/mysqld.pid" ] && kill "$(cat "$dir/mysqld.pid")" 2>/dev/null || true
  rm -f "$dir/front.pid"
  exit 0
fi

if [ "$1" = load ]; then
  shift
  exec dotnet "$here/bin/sqlserver.dll" --socket "$sock" --load "$@"
fi

mkdir -p "$dir"
if [ ! -d "$dir/data/mysql" ]; then
  mariadb-install-db --no-defaults --user="$(id -un)" --datadir="$dir/data" \
    --auth-root-authentication-method=socket --lower-case-table-names=1 >"$dir/install.log" 2>&1
fi
if [ ! -S "$sock" ] || ! mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1; then
  mariadbd --no-defaults --user="$(id -un)" --datadir="$dir/data" --socket="$sock" \
    --pid-file="$dir/mysqld.pid" --skip-networking --lower-case-table-names=1 \
    --sql-mode=PIPES_AS_CONCAT,ANSI_QUOTES,NO_BACKSLASH_ESCAPES,PAD_CHAR_TO_FULL_LENGTH,STRICT_ALL_TABLES \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --secure-file-priv= --max-connections=2000 --log-error="$dir/mysqld.log" &
  for i in $(seq 60); do
    mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 0.5
  done
fi

dotnet "$here/bin/sqlserver.dll" --socket "$sock" --port "$port" --password "$password" >"$dir/front.log" 2>&1 &
echo $! >"$dir/front.pid"
for i in $(seq 60); do
  (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && exit 0
  sleep 0.5
done
echo "the stand-in did not start; see $dir/front.log" >&2
exit 1
