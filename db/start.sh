#!/usr/bin/env bash
# Installs MariaDB, its ODBC driver and unixODBC where missing, starts this project's own MariaDB server
# (data in db/data, 127.0.0.1 port 3307, lower_case_table_names=1 as the given SQL needs), creates the
# database pos with the user pos (password pos) and loads db/schema.sql. Does nothing where that server already runs.
set -eu
cd "$(dirname "$0")"
dir=$PWD/data
sock=$dir/mariadb.sock
if ! dpkg -s mariadb-server odbc-mariadb unixodbc >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server odbc-mariadb unixodbc >/dev/null
fi
mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1 && exit 0
new=
if [ ! -d "$dir/mysql" ]; then
  mariadb-install-db --no-defaults --datadir="$dir" --user="$(id -un)" >/dev/null
  new=1
fi
mariadbd --no-defaults --datadir="$dir" --socket="$sock" --bind-address=127.0.0.1 --port=3307 \
  --lower-case-table-names=1 --user="$(id -un)" --log-error="$dir/error.log" </dev/null >/dev/null 2>&1 &
for _ in $(seq 60); do
  mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null 2>&1 && break
  sleep 1
done
if [ -n "$new" ]; then
  mariadb --no-defaults --socket="$sock" -uroot -e "CREATE DATABASE pos; CREATE USER pos@'127.0.0.1' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@'127.0.0.1';"
  mariadb --no-defaults --socket="$sock" -uroot pos < schema.sql
fi
mariadb-admin --no-defaults --socket="$sock" -uroot ping >/dev/null
