#!/bin/bash
# Installs what is missing from Debian's packages, builds the three parts and runs the tests.
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for package in mono-complete xvfb xauth python3-pyftpdlib mariadb-server odbc-mariadb unixodbc unixodbc-dev; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi

# Mono keeps the registry and the event log in folders of this run; MariaDB serves the DSN.
run=$(mktemp -d)
chmod 755 "$run"
export MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry" MONO_EVENTLOG_TYPE="local:$run/eventlog"
bash stubs/mariadb/start.sh "$run/db"
export ODBCINI="$run/db/odbc.ini"
# unixODBC's system folder of this run: the MariaDB driver with the setup stand-in (stubs/odbcsetup).
mkdir -p "$run/odbc"
printf '[MariaDB Unicode]\nDriver=libmaodbc.so\nSetup=%s\n' "$PWD/003_LanviLix/src/bin/Debug/net48/libodbcsetupstub.so" > "$run/odbc/odbcinst.ini"
touch "$run/odbc/odbc.ini"
export ODBCSYSINI="$run/odbc"
trap 'kill $(cat "$run/db/mysqld.pid")' EXIT

dotnet build All.slnx
dotnet test All.slnx --no-build
