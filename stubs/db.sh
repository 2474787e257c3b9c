#!/usr/bin/env bash
# Stand-in for the SQL Server database: starts Debian's PostgreSQL 15 on 127.0.0.1 (installed where
# missing), creates the database and its user with a password, and loads src/schema.sql.
# Runs twice in a row. Names come from TAP_BASEDATO, TAP_USUARIO and TAP_CLAVE, as in the tests.
set -eu
cd "$(dirname "$0")/.."
BASEDATO=${TAP_BASEDATO:-tapunto} USUARIO=${TAP_USUARIO:-tapunto} CLAVE=${TAP_CLAVE:-tapunto}
if [ ! -x /usr/lib/postgresql/15/bin/postgres ]; then
    apt-get update && apt-get install -y postgresql-15
fi
pg_lsclusters -h | grep -q '^15 *main ' || pg_createcluster 15 main
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
Psql() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -qtA "$@"; }
[ "$(Psql -c "Select 1 From pg_roles Where rolname = '$USUARIO'")" = 1 ] ||
    Psql -c "Create Role $USUARIO Login Password '$CLAVE'"
[ "$(Psql -c "Select 1 From pg_database Where datname = '$BASEDATO'")" = 1 ] ||
    Psql -c "Create Database $BASEDATO Owner $USUARIO"
PGPASSWORD=$CLAVE PGOPTIONS="-c client_min_messages=warning" psql -h 127.0.0.1 -U "$USUARIO" -d "$BASEDATO" -v ON_ERROR_STOP=1 -q -f src/schema.sql
