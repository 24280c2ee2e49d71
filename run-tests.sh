#!/usr/bin/env bash
# Builds the suite, starts the SQL Server stand-in with sql/, runs each test project one at a time
# (they share DrareRel's module state and one database), then stops the stand-in.
set -uo pipefail
cd "$(dirname "$0")"
port=${STANDIN_PORT:-1433}
dotnet build Enterprise.sln -nologo -v q || exit 1
log=$(mktemp)
dotnet run --no-build --project stubs/sqlserver -- --port "$port" sql/schema.sql sql/sample.sql >"$log" 2>&1 &
pid=$!
trap 'kill $pid 2>/dev/null' EXIT
until grep -q listening "$log"; do
  kill -0 $pid 2>/dev/null || { cat "$log"; exit 1; }
  sleep 0.5
done
export SQLSERVER_STANDIN=127.0.0.1,$port
passed=0 failed=0 rc=0
for p in 001_DrareRel/tests 002_jalreVio/tests 003_EvnoTix/tests; do
  out=$(dotnet test --no-build "$p" 2>&1) || rc=1
  echo "$out"
  s=$(echo "$out" | grep -oE '(Passed|Failed)!.*' | tail -1)
  passed=$((passed + $(echo "$s" | sed -nE 's/.*Passed: *([0-9]+).*/\1/p' | grep . || echo 0)))
  failed=$((failed + $(echo "$s" | sed -nE 's/.*Failed: *([0-9]+).*/\1/p' | grep . || echo 0)))
done
echo "tests: $passed passed, $failed failed"
exit $rc
