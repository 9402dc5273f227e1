#!/bin/bash
# Builds everything and runs the tests under Mono in a virtual X display; the last line it prints
# is "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build OneClickHelp.sln -nologo -v quiet -clp:ErrorsOnly || exit 1
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472" -name xunit.console.exe | head -1)
export MONO_IOMAP=all PATH="$PWD/stubs/bin:$PATH"
output=$(mktemp)
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow 2>&1 | tee "$output"
status=${PIPESTATUS[0]}
line=$(grep -aE "Total: [0-9]+" "$output" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
if [ -z "$line" ]; then echo "0 passed, 1 failed"; exit 1; fi
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
exit $status
