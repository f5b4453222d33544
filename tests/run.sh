#!/usr/bin/env bash
# Installs what Generar and its tests need (Mono, Xvfb, PostgreSQL), starts PostgreSQL, creates
# the role and database that src/App.config names, loads src/schema.sql, then builds and runs
# the tests under Mono and Xvfb. Run it as root from anywhere in the checkout.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
apt-get update -q
apt-get install -y -q mono-runtime mono-devel libmono-system-windows-forms4.0-cil xvfb xauth postgresql
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
(cd / && runuser -u postgres -- psql -q -v ON_ERROR_STOP=1) <<'SQL'
SELECT 'CREATE ROLE generar LOGIN PASSWORD ''generar''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'generar')\gexec
SELECT 'CREATE DATABASE generar OWNER generar' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'generar')\gexec
SQL
PGPASSWORD=generar psql -q -h localhost -U generar -d generar -v ON_ERROR_STOP=1 -f src/schema.sql
MONO_IOMAP=all xvfb-run -a dotnet test tests
