#!/usr/bin/env bash
# Loads the PDM database (stand-in, stubs/Pdm): starts PostgreSQL if it is down, creates role and
# database pdm when missing (with --fresh drops the database first), then runs stubs/Pdm/db/*.sql and
# each part's db/*.sql in folder order, file-name order, as pdm over TCP. Needs root (runs as postgres).
# Usage: stubs/Pdm/db/load.sh [--fresh]
set -eu
cd "$(dirname "$0")/../../.."
export LC_ALL=C
pg() { runuser -u postgres -- "$@"; }
pg_isready -q -h 127.0.0.1 -p 5432 || pg_ctlcluster 15 main start
[ "$(pg psql -tAc "select 1 from pg_roles where rolname = 'pdm'")" = 1 ] ||
  pg psql -v ON_ERROR_STOP=1 -qc "create role pdm login password 'pdm'"
[ "${1:-}" = --fresh ] && pg dropdb --if-exists --force pdm
[ "$(pg psql -tAc "select 1 from pg_database where datname = 'pdm'")" = 1 ] || pg createdb -O pdm pdm
export PGPASSWORD=pdm PGOPTIONS='-c client_min_messages=warning'
shopt -s nullglob
for f in stubs/Pdm/db/*.sql [0-9][0-9][0-9]_*/db/*.sql; do
  psql -h 127.0.0.1 -p 5432 -U pdm -d pdm -X -q -v ON_ERROR_STOP=1 -f "$f" || { echo "load.sh: $f failed" >&2; exit 1; }
done
