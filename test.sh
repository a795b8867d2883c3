#!/usr/bin/env bash
# Builds everything and runs all tests under Mono with xunit's console runner.
set -euo pipefail
top=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all
dotnet build "$top/PCSWebService.slnx" -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The tests' database: a fresh data folder of the SQL Server stand-in on port 14331.
data=$(mktemp -d)
db=$("$top/stubs/SqlServer/run.sh" "$data" 14331 "$data/sqlserver.log")
trap 'kill "$db" 2>/dev/null || true; rm -rf "$data"' EXIT
# The service's fixed Windows folders, made as start.sh makes them, under the tests' working
# directory (the runner's: the test assembly's folder).
tests="$top/tests/PCSWebService.Tests/bin/Debug/net48"
mkdir -p "$tests/c:/program files/valtatia pty ltd/plant control system" "$tests/c:/Web Service Log"
ln -sfnT c: "$tests/C:"
out=$(mktemp)
status=0
mono "$runner" "$top/tests/PCSWebService.Tests/bin/Debug/net48/PCSWebService.Tests.dll" -noshadow "$@" | tee "$out" || status=$?
summary=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$out" | tail -n 1)
rm -f "$out"
if [ -z "$summary" ]; then echo "Tests: 0 passed, 1 failed (the runner gave no summary)"; exit 1; fi
total=$(echo "$summary" | sed -E 's/.*Total: ([0-9]+).*/\1/')
errors=$(echo "$summary" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
echo "Tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
exit $status
