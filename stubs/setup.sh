#!/usr/bin/env bash
# Starts PostgreSQL 15 and creates the obbelia role and database from stubs/database.sql (the host's
# database stand-in).
set -e
here=$(cd "$(dirname "$0")" && pwd)
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -qtc \"select 1 from pg_roles where rolname='obbelia'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"create role obbelia login password 'obbelia'\""
su postgres -c "psql -qtc \"select 1 from pg_database where datname='obbelia'\"" | grep -q 1 ||
  su postgres -c "createdb -O obbelia obbelia"
PGPASSWORD=obbelia psql -q -h localhost -U obbelia -d obbelia -f "$here/database.sql" >/dev/null
