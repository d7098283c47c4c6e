#!/bin/bash
# Stand-in for the database server behind RequestFlow's DSN: starts MariaDB on 127.0.0.1 in the
# folder given, loads Oracle's to_date (to_date.sql), the library's schema and sample data, and
# writes the DSN "lanvilix" (user ixletec, password ixletec) into DIR/odbc.ini. DIR must lie
# where the mysql user can reach it.
# Then point unixODBC at it: bash stubs/mariadb/start.sh DIR && export ODBCINI=DIR/odbc.ini
set -euo pipefail
mkdir -p "$1/data"
db_dir=$(realpath "$1")
db_stubs=$(dirname "$(realpath "${BASH_SOURCE[0]}")")
# MariaDB's own port, so that a DSN with SERVER=127.0.0.1 and no PORT reaches it.
db_port=3306
chown -R mysql "$db_dir"
mysql_install_db --user=mysql --datadir="$db_dir/data" --auth-root-authentication-method=normal >/dev/null
mysqld --user=mysql --datadir="$db_dir/data" --socket="$db_dir/mysqld.sock" --port="$db_port" \
    --bind-address=127.0.0.1 --pid-file="$db_dir/mysqld.pid" --log-error="$db_dir/mysqld.err" >/dev/null 2>&1 &
for i in $(seq 1 100); do [ -S "$db_dir/mysqld.sock" ] && break; sleep 0.2; done
mysql --socket="$db_dir/mysqld.sock" -u root <<SQL
CREATE DATABASE lanvilix;
CREATE USER 'ixletec'@'127.0.0.1' IDENTIFIED BY 'ixletec';
GRANT ALL ON lanvilix.* TO 'ixletec'@'127.0.0.1';
SQL
cat "$db_stubs/to_date.sql" "$db_stubs/../../003_LanviLix/db/schema.sql" "$db_stubs/../../003_LanviLix/db/sample.sql" |
    mysql --socket="$db_dir/mysqld.sock" -u root lanvilix
cat > "$db_dir/odbc.ini" <<INI
[lanvilix]
Driver=MariaDB Unicode
SERVER=127.0.0.1
PORT=$db_port
DATABASE=lanvilix
INI
