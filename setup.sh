#!/usr/bin/env bash
# Installs what the service needs (Mono, PostgreSQL) when missing, starts the local PostgreSQL 15 cluster,
# creates role and database cvps and loads db/schema.sql. Run as root; running it again is harmless.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v mono >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete postgresql-15 >/dev/null
fi

pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start

admin() { su postgres -c "psql -qAt -v ON_ERROR_STOP=1 -c \"$1\""; }
[ "$(admin "SELECT 1 FROM pg_roles WHERE rolname = 'cvps'")" = 1 ] || admin "CREATE ROLE cvps LOGIN PASSWORD 'cvps'"
[ "$(admin "SELECT 1 FROM pg_database WHERE datname = 'cvps'")" = 1 ] || admin "CREATE DATABASE cvps OWNER cvps"

PGPASSWORD=cvps PGOPTIONS=--client-min-messages=warning psql -h 127.0.0.1 -U cvps -d cvps -q -v ON_ERROR_STOP=1 -f db/schema.sql
