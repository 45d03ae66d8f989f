#!/usr/bin/env bash
# Starts the local PostgreSQL server that stands in for the database server and loads db/*.sql
# into a fresh schema dbo of database ksmaster (role and password as in example/lib/ksmain.ini).
# PGPORT, if set, selects a server of its own on that port (DBServer=127.0.0.1,<port> in the ini).
set -euo pipefail
cd "$(dirname "$0")"
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
port=${PGPORT:-5432}
cluster=main; [ "$port" = 5432 ] || cluster=p$port
pg_lsclusters -h | grep -q "^$ver $cluster " || pg_createcluster -p "$port" "$ver" "$cluster" >/dev/null
pg_ctlcluster "$ver" "$cluster" start >/dev/null 2>&1 || true
for _ in $(seq 30); do pg_isready -q -h 127.0.0.1 -p "$port" && break; sleep 1; done
su postgres -c "psql -q -p $port -v ON_ERROR_STOP=1" <<'SQL'
SELECT 'CREATE ROLE ks LOGIN SUPERUSER PASSWORD ''ks''' WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'ks') \gexec
SELECT 'CREATE DATABASE ksmaster OWNER ks' WHERE NOT EXISTS (SELECT 1 FROM pg_database WHERE datname = 'ksmaster') \gexec
ALTER DATABASE ksmaster SET datestyle TO 'ISO, DMY';
ALTER DATABASE ksmaster SET search_path TO dbo, public;
SQL
export PGPASSWORD=ks PGOPTIONS="-c client_min_messages=warning"
psql -q -h 127.0.0.1 -p "$port" -U ks -d ksmaster -v ON_ERROR_STOP=1 -c "DROP SCHEMA IF EXISTS dbo CASCADE; CREATE SCHEMA dbo;"
for f in *.sql; do
  psql -q -h 127.0.0.1 -p "$port" -U ks -d ksmaster -v ON_ERROR_STOP=1 -f "$f"
done
