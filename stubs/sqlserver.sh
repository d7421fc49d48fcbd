#!/usr/bin/env bash
# Starts PostgreSQL, loads the sample Zalnevel database (afresh) and starts the SQL Server stand-in
# on 127.0.0.1:${SQL_PORT:-14330}. The program's connection string is then
#   Data Source=127.0.0.1,14330;Initial Catalog=zalnevel;User ID=zalnevel;Password=zalnevel
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${SQL_PORT:-14330}
version=$(ls /etc/postgresql | sort -n | tail -n 1)
pg_ctlcluster "$version" main start >/dev/null 2>&1 || pg_ctlcluster "$version" main status >/dev/null
su postgres -c "psql -v ON_ERROR_STOP=1 -q -o /dev/null" <<'SQL'
SET client_min_messages TO warning;
SELECT pg_terminate_backend(pid) FROM pg_stat_activity WHERE datname = 'zalnevel';
DROP DATABASE IF EXISTS zalnevel;
DO $$ BEGIN
  IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'zalnevel') THEN CREATE ROLE zalnevel LOGIN PASSWORD 'zalnevel'; END IF;
END $$;
CREATE DATABASE zalnevel OWNER zalnevel;
SQL
PGPASSWORD=zalnevel psql -v ON_ERROR_STOP=1 -q -h localhost -U zalnevel -d zalnevel -f "$here/zalnevel.sql" >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null; then
  dotnet build -v q --nologo "$here/SqlServerStandIn/SqlServerStandIn.vbproj" >/dev/null
  nohup dotnet "$here/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll" "$port" >/tmp/sqlserver-standin.log 2>&1 &
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && break; sleep 0.2; done
fi
echo "SQL Server stand-in on 127.0.0.1:$port with the sample Zalnevel database"
