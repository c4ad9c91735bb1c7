#!/bin/bash
# Stand-in ERP server: PostgreSQL (standing in for SQL Server). Installs and starts the local cluster,
# creates the login sdone/sdone, then (re)creates the company database [name, default sdone] from erp.sql.
set -e
DB="${1:-sdone}"
HERE="$(cd "$(dirname "$0")" && pwd)"
if [ ! -x /usr/lib/postgresql/15/bin/postgres ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
pg_lsclusters -h | grep -q '^15 *main' || pg_createcluster 15 main >/dev/null
pg_lsclusters -h | grep -q '^15 *main.*online' || pg_ctlcluster 15 main start
for i in $(seq 30); do su postgres -c "psql -qtAc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
su postgres -c "psql -qtAc \"select 1 from pg_roles where rolname='sdone'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"create role sdone login superuser password 'sdone'\""
export PGPASSWORD=sdone PGOPTIONS="-c client_min_messages=warning"
psql -h localhost -U sdone -d postgres -qc "drop database if exists \"$DB\" with (force)" -c "create database \"$DB\""
psql -h localhost -U sdone -d "$DB" -q -v ON_ERROR_STOP=1 -f "$HERE/SAPbobsCOM/erp.sql" >/dev/null
echo "database $DB ready"
