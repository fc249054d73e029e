#!/bin/bash
# Installs PostgreSQL (if missing), starts its cluster, creates the role and database bfm00300 and
# loads schema.sql. Run as root.
set -euo pipefail
cd "$(dirname "$0")"
if [ -z "$(pg_lsclusters -h 2>/dev/null)" ]; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y postgresql
fi
read -r version cluster port _ < <(pg_lsclusters -h | head -1)
pg_ctlcluster "$version" "$cluster" start 2>/dev/null || true
psql_admin() { (cd / && runuser -u postgres -- psql -p "$port" -v ON_ERROR_STOP=1 -qtA "$@"); }
[ "$(psql_admin -c "SELECT 1 FROM pg_roles WHERE rolname = 'bfm00300'")" = 1 ] ||
    psql_admin -c "CREATE ROLE bfm00300 LOGIN PASSWORD 'bfm00300'"
[ "$(psql_admin -c "SELECT 1 FROM pg_database WHERE datname = 'bfm00300'")" = 1 ] ||
    psql_admin -c "CREATE DATABASE bfm00300 OWNER bfm00300"
PGOPTIONS="-c client_min_messages=warning" PGPASSWORD=bfm00300 psql -h localhost -p "$port" -U bfm00300 -d bfm00300 -v ON_ERROR_STOP=1 -q -f schema.sql
