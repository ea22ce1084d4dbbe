#!/bin/bash
# Starts PostgreSQL, creates the role and the database of the Optima database stand-in and loads
# stubs/optima.sql into it. Run as root.
set -e
cd "$(dirname "$0")"
read -r wersja klaster _ < <(pg_lsclusters -h)
pg_ctlcluster "$wersja" "$klaster" start >/dev/null 2>&1 || true
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname = 'optima'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE optima LOGIN PASSWORD 'optima'\""
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname = 'optima'\"" | grep -q 1 ||
  su postgres -c "createdb -O optima optima"
PGPASSWORD=optima PGOPTIONS="-c client_min_messages=warning" psql -q -h localhost -U optima -d optima -v ON_ERROR_STOP=1 -f optima.sql
