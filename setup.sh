#!/usr/bin/env bash
# Sourced by run.sh and test.sh: installs what the program needs here (Mono, Xvfb, PostgreSQL),
# starts a display when there is none, and starts the SQL Server stand-in with the
# sample Zalnevel database.
if ! command -v mono >/dev/null || ! command -v Xvfb >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
  apt-get update -qq >/dev/null && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb postgresql >/dev/null || exit 1
fi
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  pgrep -f "Xvfb :99" >/dev/null || { Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 & sleep 2; }
fi
export MONO_IOMAP=all
export SM_CONNECTION="Data Source=127.0.0.1,${SQL_PORT:-14330};Initial Catalog=zalnevel;User ID=zalnevel;Password=zalnevel"
"$(dirname "${BASH_SOURCE[0]}")/stubs/sqlserver.sh" || exit 1
