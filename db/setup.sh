#!/usr/bin/env bash
# Starts the local PostgreSQL server that stands in for the database server and loads db/*.sql
# into a fresh schema dbo of database ksmaster (role and password as in example/lib/ksmain.ini).
set -euo pipefail
cd "$(dirname "$0")"
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$ver main" || pg_createcluster "$ver" main >/dev/null
pg_ctlcluster "$ver" main start >/dev/null 2>&1 || true
for _ in $(seq 30); do pg_isready -q -h 127.0.0.1 && break; sleep 1; done
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
SELECT 'CREATE ROLE ks LOGIN SUPERUSER PASSWORD ''ks''' WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'ks') \gexec
SELECT 'CREATE DATABASE ksmaster OWNER ks' WHERE NOT EXISTS (SELECT 1 FROM pg_database WHERE datname = 'ksmaster') \gexec
ALTER DATABASE ksmaster SET datestyle TO 'ISO, DMY';
ALTER DATABASE ksmaster SET search_path TO dbo, public;
SQL
export PGPASSWORD=ks PGOPTIONS="-c client_min_messages=warning"
psql -q -h 127.0.0.1 -U ks -d ksmaster -v ON_ERROR_STOP=1 -c "DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA dbo;"
for f in *.sql; do
  psql -q -h 127.0.0.1 -U ks -d ksmaster -v ON_ERROR_STOP=1 -f "$f"
done
