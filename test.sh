#!/usr/bin/env bash
# Builds everything and runs all tests on a clean checkout; prints "N passed, N failed".
cd "$(dirname "$0")" && source ./setup.sh
dotnet test tests/SchoolMessenger.Tests/SchoolMessenger.Tests.vbproj 2>&1 | tee /tmp/schoolmessenger-test.log
summary=$(grep -E "^(Passed|Failed)!" /tmp/schoolmessenger-test.log | tail -n 1)
passed=$(echo "$summary" | sed -n 's/.*Passed: *\([0-9]*\).*/\1/p')
failed=$(echo "$summary" | sed -n 's/.*Failed: *\([0-9]*\).*/\1/p')
echo "${passed:-0} passed, ${failed:-1} failed"
[ -n "$passed" ] && [ "$passed" -gt 0 ] && [ "${failed:-1}" -eq 0 ]
