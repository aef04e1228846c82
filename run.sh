#!/bin/sh
# ./run.sh test              builds everything and runs all tests
# ./run.sh example ARGS...   runs the example program (./run.sh example prints its commands)
# Both start PostgreSQL 15 when it is not running and create the role and database the PG* settings
# name (defaults: dalrenor / dalrenor on localhost); run as root or as a user who may do so.
set -e
cd "$(dirname "$0")"
: "${PGUSER:=dalrenor}" "${PGPASSWORD:=dalrenor}" "${PGDATABASE:=dalrenor}"
pg_lsclusters -h 15 main | grep -q online || pg_ctlcluster 15 main start
# The administrator's calls, to the maintenance database, whatever role and database the PG* settings name.
as_postgres() { ( unset PGUSER PGPASSWORD PGDATABASE
  if [ "$(id -u)" = 0 ]; then su postgres -c "psql -X -q -tA -v ON_ERROR_STOP=1 -d postgres $*"; else psql -X -q -tA -v ON_ERROR_STOP=1 -d postgres "$@"; fi ) }
[ -n "$(as_postgres "-c \"SELECT 1 FROM pg_roles WHERE rolname = '$PGUSER'\"")" ] ||
  as_postgres "-c \"CREATE ROLE \\\"$PGUSER\\\" LOGIN CREATEDB CREATEROLE PASSWORD '$PGPASSWORD'\""
[ -n "$(as_postgres "-c \"SELECT 1 FROM pg_database WHERE datname = '$PGDATABASE'\"")" ] ||
  as_postgres "-c \"CREATE DATABASE \\\"$PGDATABASE\\\" OWNER \\\"$PGUSER\\\"\""

case "$1" in
  test) dotnet build Dalrenor.slnx && dotnet test Dalrenor.slnx --no-build ;;
  example) shift; dotnet run --project example -- "$@" ;;
  *) sed -n '2,3p' "$0"; exit 1 ;;
esac
