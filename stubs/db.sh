#!/usr/bin/env bash
# Database stand-in: starts MariaDB (Debian's mariadb-server) in place of SQL Server, in a data
# folder of its own, reached on a Unix socket, and loads the host program's tables (schema.sql).
# The stand-in in CLD__BASE finds it through SYTAVAN_DB (a MySqlConnector connection string),
# which defaults to the socket below. Run it again at will: a running server is reused and the
# two databases are made anew. Files named as arguments are then loaded into the company
# database (example/dati.sql holds a few rows for the example).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dir=${SYTAVAN_DBDIR:-/tmp/sytavan-mariadb}
sock=$dir/mysqld.sock

if ! command -v mariadbd >/dev/null && [ ! -x /usr/sbin/mariadbd ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi

if ! mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1; then
  mkdir -p "$dir"
  cat > "$dir/my.cnf" <<CNF
[mariadbd]
datadir=$dir/data
socket=$sock
pid-file=$dir/mysqld.pid
skip-networking
user=root
lower_case_table_names=1
character-set-server=utf8mb4
sql_mode=STRICT_TRANS_TABLES,NO_ENGINE_SUBSTITUTION,NO_BACKSLASH_ESCAPES
CNF
  if [ ! -d "$dir/data/mysql" ]; then
    mariadb-install-db --defaults-file="$dir/my.cnf" --auth-root-authentication-method=normal >"$dir/install.log" 2>&1
  fi
  /usr/sbin/mariadbd --defaults-file="$dir/my.cnf" >"$dir/server.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --socket="$sock" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi

mariadb --socket="$sock" -uroot <<SQL
DROP DATABASE IF EXISTS sytavan_ditta;
DROP DATABASE IF EXISTS sytavan_prc;
CREATE DATABASE sytavan_ditta;
CREATE DATABASE sytavan_prc;
SQL
mariadb --socket="$sock" -uroot < "$here/schema.sql"
for rows in "$@"; do mariadb --socket="$sock" -uroot sytavan_ditta < "$rows"; done
echo "database stand-in ready on $sock"
