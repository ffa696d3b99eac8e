#!/usr/bin/env bash
# Builds every part and runs the tests: ./build.sh
# Test results: .build/test-results/*.trx
set -euo pipefail
cd "$(dirname "$0")"

# The database: PostgreSQL 15 (installed when missing) on 127.0.0.1, database and user dmx (password dmx),
# the DNN stand-in's tables and then the module's schema applied (again only when a schema file changed).
as_postgres() { if [ "$(id -u)" = 0 ]; then su postgres -c "$1"; else sudo -u postgres sh -c "$1"; fi; }
if ! command -v pg_ctlcluster >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql-15 >/dev/null
fi
pg_ctlcluster 15 main start || [ $? -eq 2 ]
as_postgres "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname = 'dmx'\"" | grep -q 1 \
  || as_postgres "psql -qc \"CREATE USER dmx WITH PASSWORD 'dmx'\""
as_postgres "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'dmx'\"" | grep -q 1 \
  || as_postgres "psql -qc 'CREATE DATABASE dmx OWNER dmx'"
schemas=(stubs/DotNetNuke/Schema.sql Welnovel.DNN.Modules.DMX.Core/src/Providers/DataProviders/PostgreSQL/*.sql)
stamp=$(cat "${schemas[@]}" | md5sum | cut -c1-32)
export PGPASSWORD=dmx PGOPTIONS='-c client_min_messages=warning'
db() { psql -h 127.0.0.1 -U dmx -d dmx -qAt -v ON_ERROR_STOP=1 "$@"; }
if [ "$(db -c "SELECT obj_description(oid, 'pg_namespace') FROM pg_namespace WHERE nspname = 'dbo'")" != "$stamp" ]; then
  { cat "${schemas[@]}"; echo "COMMENT ON SCHEMA dbo IS '$stamp';"; } | db -1 -f - >/dev/null
fi

dotnet build DMX.sln -nologo -clp:ErrorsOnly
rm -rf .build/test-results
# The S3 stand-in the storage tests use: moto_server on 127.0.0.1:5055, stopped when the script ends.
moto_server -H 127.0.0.1 -p 5055 >/dev/null 2>&1 & moto=$!; trap 'kill $moto 2>/dev/null || true' EXIT
for _ in $(seq 50); do curl -s -o /dev/null http://127.0.0.1:5055/ && break; sleep 0.2; done
dotnet test DMX.sln --no-build -nologo --logger "trx;LogFileName=results.trx" --results-directory .build/test-results
