#!/usr/bin/env bash
# Builds part 001 (custom actions, the Windows Installer stand-in, the SQL Server stand-in if present, the tests)
# and runs its tests under mono: in a private network namespace (the SQL stand-in takes 127.0.0.1:1433) and
# under Xvfb (message boxes are Mono's real Windows Forms; -noreset, so the server doesn't refuse a
# connection while it resets after its last client left). Prints the runner's summary and "001: N passed, N failed".
set -e
cd "$(dirname "$0")"
tests=tests/MovNextSetupCustomAction1.Tests.csproj
dotnet build "$tests" -nologo -v q
if [ -f ../stubs/SqlServer/SqlServer.csproj ]; then dotnet build ../stubs/SqlServer/SqlServer.csproj -nologo -v q; fi
runner="$(dotnet msbuild "$tests" -getProperty:PkgXunit_Runner_Console)/tools/net472/xunit.console.exe"
out=$(mktemp)
set +e
(cd tests/bin/Debug/net48 && unshare -n bash -c 'ip link set lo up && xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono "$0" MovNextSetupCustomAction1.Tests.dll -noshadow -parallel none -xml "$1"' "$runner" "$out.xml") 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
set -e
# One line per test from the runner's xml report: <test name="..." ... result="Pass|Fail|Skip">
grep -o '<test name="[^"]*"[^>]*result="[A-Za-z]*"' "$out.xml" 2>/dev/null | sed -E 's/<test name="([^"]*)".*result="([A-Za-z]*)"/  \2  \1/' || true
rm -f "$out.xml"
summary=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+' "$out" | tail -1)
rm -f "$out"
total=$(echo "$summary" | sed -E 's/.*Total: ([0-9]+).*/\1/')
errors=$(echo "$summary" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
skipped=$(echo "$summary" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
if [ -z "$summary" ]; then total=0 errors=0 failed=0 skipped=0; [ $rc -ne 0 ] || rc=1; fi
echo "001: $((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
exit $rc
