#!/usr/bin/env bash
# Builds every part and stub into bin/, then runs all tests under Mono inside Xvfb.
set -u
cd "$(dirname "$0")"
dotnet build ToolSet.slnx -v q -nologo || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
passed=0; failed=0
for dll in bin/DialogTests.dll bin/ToolTests.dll; do
  [ -f "$dll" ] || continue
  xvfb-run -a mono "$runner" "$dll" -parallel none -xml "$dll.xml" 2>&1 | grep -v XGetInputFocus
  p=$(grep -o 'passed="[0-9]*"' "$dll.xml" | head -1 | tr -dc 0-9); f=$(grep -o 'failed="[0-9]*"' "$dll.xml" | head -1 | tr -dc 0-9)
  passed=$((passed + ${p:-0})); failed=$((failed + ${f:-1}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
