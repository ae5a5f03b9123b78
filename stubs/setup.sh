#!/bin/bash
# Installs, as root, the Debian packages that build, run and test the tool on this machine.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-devel libmono-system-windows-forms4.0-cil xvfb xauth xdotool unixodbc libsqliteodbc postgresql odbc-postgresql >/dev/null
# PostgreSQL stands in for SQL Server: the "SQL Server" ODBC driver, a running cluster, and the
# tests' role and database (Settings.xml's SqlServerUserID, SqlServerPass and SqlServerCatalog).
odbcinst -i -d -f "$(dirname "$0")/odbcinst.ini" >/dev/null
service postgresql start >/dev/null
if ! su postgres -c "psql -tAc \"select 1 from pg_roles where rolname = 'patchtest'\"" | grep -q 1; then
    su postgres -c "psql -qc \"create role patchtest login password 'patchtest'\""
    su postgres -c "createdb -O patchtest patchtest"
fi
