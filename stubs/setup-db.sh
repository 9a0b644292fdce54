#!/usr/bin/env bash
# Stand-in for the host's database server: installs PostgreSQL from Debian's packages when it is
# missing, starts it, creates the role and database "fennoren" and loads src/schema.sql, then any
# further .sql files given as arguments. Running it again does no harm.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! compgen -G "/usr/lib/postgresql/*/bin/postgres" >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
service postgresql start
as_postgres() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -tAc "$1"; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'fennoren'")" = 1 ] ||
    as_postgres "CREATE ROLE fennoren LOGIN PASSWORD 'fennoren'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'fennoren'")" = 1 ] ||
    as_postgres "CREATE DATABASE fennoren OWNER fennoren"
for file in src/schema.sql "$@"; do
    PGPASSWORD=fennoren PGOPTIONS="-c client_min_messages=warning" psql -q -h localhost -U fennoren -d fennoren -v ON_ERROR_STOP=1 -f "$file"
done
