#!/bin/bash
# Builds the solution, runs every test assembly under Mono and ends with "N passed, N failed".
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build PrinovelGenericHART.sln -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp -d)
status=0
for asm in tests/*/bin/Debug/*Tests.dll; do
  name=$(basename "$asm" .dll)
  xvfb-run -a mono "$runner" "$asm" -noshadow -noappdomain -xml "$results/$name.xml" || status=1
  [ -f "$results/$name.xml" ] || { echo "$name: no results"; status=1; }
done
passed=0; failed=0
for x in "$results"/*.xml; do
  p=$(grep -o '<assembly [^>]*' "$x" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*' | paste -sd+ | bc)
  f=$(grep -o '<assembly [^>]*' "$x" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*' | paste -sd+ | bc)
  passed=$((passed + ${p:-0})); failed=$((failed + ${f:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
