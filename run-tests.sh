#!/usr/bin/env bash
# The whole repository's test command: installs what is missing, builds every part, runs every
# test project and ends with one line "N passed, N failed".
set -u
cd "$(dirname "$0")"

if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth >/dev/null || exit 1
fi

passed=0; failed=0; rc=0

# Runs one dotnet test project and adds its counts.
dotnet_tests() {
  local out
  out=$(dotnet test "$1" 2>&1); local code=$?
  echo "$out" | grep -E "error|Failed |Passed!|Failed!" | grep -v "^\s*$"
  local line; line=$(echo "$out" | grep -E "Failed: +[0-9]+, Passed: +[0-9]+" | tail -1)
  if [ -n "$line" ]; then
    passed=$((passed + $(echo "$line" | sed -E 's/.*Passed: +([0-9]+).*/\1/')))
    failed=$((failed + $(echo "$line" | sed -E 's/.*Failed: +([0-9]+).*/\1/')))
  fi
  [ $code = 0 ] || rc=1
}

# 001 runs under Mono: its own script builds it and prints "001: N passed, N failed".
out=$(bash MovNextSetupCustomAction1/test.sh 2>&1) || rc=1
echo "$out" | grep -E "error|Pass |Fail |^001:"
line=$(echo "$out" | grep -E "^001: [0-9]+ passed, [0-9]+ failed" | tail -1)
[ -n "$line" ] || rc=1
passed=$((passed + $(echo "$line" | sed -E 's/^001: ([0-9]+) passed.*/\1/;t;s/.*/0/')))
failed=$((failed + $(echo "$line" | sed -E 's/.* ([0-9]+) failed/\1/;t;s/.*/0/')))

dotnet build MjpegProcessor/example -v q -nologo >/dev/null || rc=1
dotnet_tests MjpegProcessor/tests

dotnet build FendaLinBasic/example -v q -nologo >/dev/null || rc=1
dotnet_tests FendaLinBasic/tests

echo "$passed passed, $failed failed"
[ $rc = 0 ] && [ $failed = 0 ]
