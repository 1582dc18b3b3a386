#!/usr/bin/env bash
# Brings up the databases the program's connection strings name, on this machine's PostgreSQL:
# tedef (the program's own schema, db/tedef.sql), insunix, vtime and stro (stand-ins,
# stubs/*.sql), and the seed that stands in for the Liquidaciones program (stubs/seed.sql).
# Installs PostgreSQL when missing. The databases are created and loaded when they do not all
# exist yet; with --reset they are dropped and started afresh.
# TEDEF_RUTA: folder of the lotes (Por_Procesar, Comprimidos, Descomprimidos, Errores inside).
set -euo pipefail
here=$(cd "$(dirname "$0")/.." && pwd)
ruta=${TEDEF_RUTA:-$here/lotes}

if ! command -v pg_ctlcluster >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
ver=$(ls /etc/postgresql | sort -n | tail -1)
pg_lsclusters | grep -q "^$ver  *main" || pg_createcluster "$ver" main >/dev/null
pg_ctlcluster "$ver" main start >/dev/null 2>&1 || true
timeout 120 bash -c 'until pg_isready -q -h localhost; do sleep 0.5; done'

psql_() { su postgres -c "PGOPTIONS='-c client_min_messages=warning' psql -v ON_ERROR_STOP=1 -q $*"; }
mkdir -p "$ruta"/{Por_Procesar,Comprimidos,Descomprimidos,Errores}
if [ "${1:-}" != --reset ] && [ "$(psql_ "-Atc \"SELECT count(*) FROM pg_database WHERE datname IN ('tedef', 'insunix', 'vtime', 'stro')\"")" = 4 ]; then
  echo "PostgreSQL ready: tedef, insunix, vtime, stro"
  exit 0
fi
for db in tedef insunix vtime stro; do
  psql_ "-c \"DROP DATABASE IF EXISTS $db WITH (FORCE)\""
done
# The role is kept when it exists: other databases of the cluster may belong to it.
if [ "$(psql_ "-Atc \"SELECT 1 FROM pg_roles WHERE rolname = 'tedef'\"")" = 1 ]; then
  psql_ "-c \"ALTER ROLE tedef LOGIN PASSWORD 'tedef'\""
else
  psql_ "-c \"CREATE ROLE tedef LOGIN PASSWORD 'tedef'\""
fi
for db in tedef insunix vtime stro; do
  psql_ "-c \"CREATE DATABASE $db OWNER tedef\""
  psql_ "-c \"ALTER DATABASE $db SET datestyle TO 'ISO, DMY'\""
done
load() { PGPASSWORD=tedef PGOPTIONS='-c client_min_messages=warning' psql -v ON_ERROR_STOP=1 -q -h localhost -U tedef -d "$1" "${@:3}" -f "$2"; }
load tedef "$here/db/tedef.sql"
load insunix "$here/stubs/insunix.sql"
load vtime "$here/stubs/vtime.sql"
load stro "$here/stubs/stro.sql"
load tedef "$here/stubs/seed.sql" -v ruta="$ruta"
echo "PostgreSQL ready: tedef, insunix, vtime, stro (fresh); lotes in $ruta"
