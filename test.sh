#!/usr/bin/env bash
# Builds everything (both parts, the stand-ins and the host example) and runs all tests under Mono
# with xunit's console runner. The last line is "N passed, N failed".
set -u
cd "$(dirname "$0")"
for project in stubs/HostExample 001_PropPublisher/tests 002_ToolsAddin/tests; do
  dotnet build "$project" -nologo -v q || exit 1
done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
mono "$runner" 001_PropPublisher/tests/bin/Debug/net48/PropPublisher.Tests.dll 002_ToolsAddin/tests/bin/Debug/net48/ToolsAddin.Tests.dll -noshadow | tee "$out"
status=${PIPESTATUS[0]}
total=$(grep -oE 'Total: *[0-9]+' "$out" | awk '{s += $2} END {print s + 0}')
failed=$(grep -oE '(Errors|Failed): *[0-9]+' "$out" | awk '{s += $2} END {print s + 0}')
skipped=$(grep -oE 'Skipped: *[0-9]+' "$out" | awk '{s += $2} END {print s + 0}')
echo "$((total - failed - skipped)) passed, $failed failed"
[ "$status" -eq 0 ] && [ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
