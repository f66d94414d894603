#!/usr/bin/env bash
# Installs what is missing, builds every part, starts the database stand-in and runs all the tests
# under mono; fails when one fails.
set -euo pipefail
cd "$(dirname "$0")"
missing=()
command -v mono >/dev/null || missing+=(mono-complete)
command -v gcc >/dev/null || missing+=(gcc)
ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1 || missing+=(postgresql)
if [ ${#missing[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${missing[@]}"
fi
dotnet build Backend.slnx
bash stubs/postgres/start.sh
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //; s:/*$::')
console="$packages/nunit.runners/2.6.4/tools/nunit-console.exe"
status=0 passed=0 failed=0
for tests in src/org/vallerel/bkt/core/test/bin/Debug/net48/org.vallerel.bkt.core.test.dll \
             tests/Syncer.Tests/bin/Debug/net48/Syncer.Tests.dll; do
  result="$(dirname "$tests")/TestResult.xml"; rm -f "$result"
  mono "$console" -nologo "$tests" -xml="$result" || status=1
  read -r total errors failures < <(sed -n 's/.*<test-results .*total="\([0-9]*\)" errors="\([0-9]*\)" failures="\([0-9]*\)".*/\1 \2 \3/p' "$result")
  passed=$((passed + total - errors - failures)) failed=$((failed + errors + failures))
done
echo "$passed passed, $failed failed"
exit $status
