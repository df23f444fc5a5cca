#!/bin/bash
# Stand-in for the system's Oracle database: Debian's PostgreSQL on localhost. Starts the server,
# makes the role and database named in src/INI/初期設定.xml (mt0904a), loads the schema and the
# messages (src/MT0904A.sql) and the sample data (stubs/sample.sql). Run again to start afresh.
set -e
here=$(cd "$(dirname "$0")" && pwd)
ver=$(ls /etc/postgresql | sort -n | tail -1)
if ! pg_isready -q; then
  # Lock files left by a killed server can name a live process of another program, or the
  # server's own zombie that nothing has reaped yet: neither serves, so only a running postgres counts.
  ps -C postgres -o stat= | grep -qv '^Z' || rm -f "/var/lib/postgresql/$ver/main/postmaster.pid" /var/run/postgresql/.s.PGSQL.*
  pg_ctlcluster "$ver" main start
fi
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
SET client_min_messages = warning;
DROP DATABASE IF EXISTS mt0904a;
DROP ROLE IF EXISTS mt0904a;
CREATE ROLE mt0904a LOGIN PASSWORD 'mt0904a';
CREATE DATABASE mt0904a OWNER mt0904a ENCODING 'UTF8' TEMPLATE template0;
SQL
PGPASSWORD=mt0904a psql -q -h localhost -U mt0904a -d mt0904a -v ON_ERROR_STOP=1 \
  -f "$here/../src/MT0904A.sql" -f "$here/sample.sql"
