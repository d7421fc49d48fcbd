#!/usr/bin/env bash
# Starts the program as its host would, against the SQL Server stand-in: user 1, school 1 unless
# other ids are given (./run.sh USERID SCHOOLID).
cd "$(dirname "$0")" && source ./setup.sh
dotnet build -v q --nologo src/SchoolMessenger.vbproj >/dev/null || exit 1
exec mono src/bin/Debug/net48/SchoolMessenger.exe "$SM_CONNECTION" "${1:-1}" "${2:-1}"
