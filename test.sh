#!/usr/bin/env bash
# The README's test command: as root, installs and starts MariaDB and PostgreSQL where they are
# missing, makes the test users and databases, starts stubs/SqlServer, then runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
DB_USER=${ACTDB_USER:-actdb} DB_PASS=${ACTDB_PASSWORD:-actdb} DB_NAME=${ACTDB_DATABASE:-actdb}

missing=()
command -v mariadbd >/dev/null || [ -x /usr/sbin/mariadbd ] || missing+=(mariadb-server)
ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1 || missing+=(postgresql)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi

service mariadb start || service mysql start
mariadb -u root <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB_NAME\`;
CREATE OR REPLACE USER '$DB_USER'@'localhost' IDENTIFIED BY '$DB_PASS';
CREATE OR REPLACE USER '$DB_USER'@'%' IDENTIFIED BY '$DB_PASS';
GRANT ALL ON \`$DB_NAME\`.* TO '$DB_USER'@'localhost', '$DB_USER'@'%';
SQL

pg_lsclusters -h | grep -q . || pg_createcluster "$(ls /usr/lib/postgresql | sort -n | tail -1)" main
pg_lsclusters -h | while read -r ver name _; do pg_ctlcluster "$ver" "$name" start || true; done
as_pg() { su postgres -c "psql -v ON_ERROR_STOP=1 -tAc \"$1\""; }
as_pg "SELECT 1 FROM pg_roles WHERE rolname='$DB_USER'" | grep -q 1 || as_pg "CREATE ROLE $DB_USER LOGIN"
as_pg "ALTER ROLE $DB_USER LOGIN PASSWORD '$DB_PASS'"
as_pg "SELECT 1 FROM pg_database WHERE datname='$DB_NAME'" | grep -q 1 || as_pg "CREATE DATABASE $DB_NAME OWNER $DB_USER"

# The SQL Server stand-in keeps its SQLite files in a folder of its own, and stops with this script.
dotnet build stubs/SqlServer -o stubs/SqlServer/bin/run
data=$(mktemp -d)
(cd "$data" && exec dotnet "$OLDPWD/stubs/SqlServer/bin/run/SqlServer.dll" "$DB_USER" "$DB_PASS" "${ACTDB_MSSQL_PORT:-1433}") &
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data"' EXIT
for _ in $(seq 60); do (exec 3<>"/dev/tcp/127.0.0.1/${ACTDB_MSSQL_PORT:-1433}") 2>/dev/null && break; sleep 1; done

dotnet test tests
