#!/usr/bin/env bash
# Builds every part (SelraVik.sln) and runs every test project (*/tests) under Mono.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SelraVik.slnx -nologo -v q -clp:ErrorsOnly || exit 1
stubs/slapd.sh start || exit 1   # the Active Directory stand-in for 002/003
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
passed=0; failed=0
for dll in */tests/bin/Debug/net48/*.Tests.dll; do
  out=$(mono "$runner" "$dll" -noshadow -nologo 2>&1); echo "$out"
  read -r total errors fails skipped < <(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' | tail -1)
  if [ -z "${total:-}" ]; then failed=$((failed + 1)); continue; fi
  passed=$((passed + total - fails - skipped)); failed=$((failed + fails + errors))
done
stubs/slapd.sh stop
echo "tests: $passed passed, $failed failed"
[ "$failed" -eq 0 ]
