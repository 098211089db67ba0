#!/usr/bin/env bash
# Builds every part (SelraVik.slnx) and runs every test project (*/tests) under Mono.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SelraVik.slnx -nologo -v q -clp:ErrorsOnly || exit 1
stubs/slapd.sh start || exit 1   # the Active Directory stand-in for 002/003
# The SQL Server stand-in (005, 007, 008, 009): started here unless one already answers, then stopped if started here.
sqlserver=0
if ! (exec 3<>"/dev/tcp/127.0.0.1/${SQLSERVER_PORT:-14330}") 2>/dev/null; then stubs/sqlserver.sh start || exit 1; sqlserver=1; fi
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
passed=0; failed=0
for dll in */tests/bin/Debug/net48/*.Tests.dll stubs/*/tests/bin/Debug/net48/*.Tests.dll; do
  [ -f "$dll" ] || continue
  out=$(mono "$runner" "$dll" -noshadow -nologo 2>&1); echo "$out"
  read -r total errors fails skipped < <(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' | tail -1)
  if [ -z "${total:-}" ]; then failed=$((failed + 1)); continue; fi
  passed=$((passed + total - fails - skipped)); failed=$((failed + fails + errors))
done
stubs/slapd.sh stop
[ "$sqlserver" = 1 ] && stubs/sqlserver.sh stop
echo "tests: $passed passed, $failed failed"
[ "$failed" -eq 0 ]
