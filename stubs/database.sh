#!/usr/bin/env bash
# Stand-in for the portal's SQL Server: Debian's MariaDB in .run/db on 127.0.0.1:3307, run with
# sql_mode=MSSQL so the page's [bracketed] SQL runs unchanged. Database portal, user portal.
set -e
cd "$(dirname "$0")/.."
dir=$PWD/.run/db
sql() { mariadb --socket="$dir/sock" "$@"; }
if [ ! -d "$dir/data" ]; then
  mkdir -p "$dir"
  mariadb-install-db --datadir="$dir/data" --user=root >/dev/null
  fresh=1
fi
if ! pgrep -f "mariadbd --datadir=$dir/data" >/dev/null; then
  mariadbd --datadir="$dir/data" --socket="$dir/sock" --port=3307 --bind-address=127.0.0.1 \
    --sql-mode=MSSQL --user=root --pid-file="$dir/pid" --log-error="$dir/log" 2>/dev/null &
  for i in $(seq 60); do sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
if [ -n "$fresh" ]; then
  sql -e "CREATE DATABASE portal; CREATE USER portal@'127.0.0.1' IDENTIFIED BY 'portal'; GRANT ALL ON portal.* TO portal@'127.0.0.1'"
  sql portal < src/schema.sql
  sql portal < stubs/startdata.sql
fi
