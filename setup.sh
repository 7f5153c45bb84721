#!/bin/bash
# Installs Mono where missing, starts PostgreSQL unless it already answers, creates the role and
# the database where absent and loads the schema. Run as root; safe to run again.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel >/dev/null
fi
pg_isready -q || pg_ctlcluster 15 main start >/dev/null 2>&1 || pg_ctlcluster 15 main status >/dev/null
as_pg() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtA $*"; }
[ "$(as_pg "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'imageuser'\"")" = 1 ] ||
    as_pg "-c \"CREATE ROLE imageuser LOGIN PASSWORD 'imagepass'\""
[ "$(as_pg "-c \"SELECT 1 FROM pg_database WHERE datname = 'imagedb'\"")" = 1 ] ||
    as_pg "-c \"CREATE DATABASE imagedb OWNER imageuser\""
PGPASSWORD=imagepass PGOPTIONS="-c client_min_messages=warning" psql -v ON_ERROR_STOP=1 -q -h localhost -U imageuser -d imagedb -f src/schema.sql
