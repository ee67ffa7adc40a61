#!/bin/sh
# Starts the machine's PostgreSQL 15 cluster, creates the role and database requestXpress
# and loads database/requestXpress.sql into it (anew: the schema dbo is dropped first).
set -e
cd "$(dirname "$0")"
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname='requestxpress'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"CREATE ROLE requestxpress LOGIN PASSWORD 'requestxpress'\""
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname='requestXpress'\"" | grep -q 1 ||
  su postgres -c "psql -qc 'CREATE DATABASE \"requestXpress\" OWNER requestxpress'"
PGPASSWORD=requestxpress psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U requestxpress -d requestXpress -f database/requestXpress.sql
