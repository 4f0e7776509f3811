#!/usr/bin/env bash
# Builds every project and runs every test project under Mono with the xunit console runner.
# Ends with the line "N passed, N failed"; exits non-zero when a build or a test fails.
set -u
cd "$(dirname "$0")"
if ! dotnet build Zenvilix.sln -nodeReuse:false -v q -nologo; then
  echo "build failed"; echo "0 passed, 1 failed"; exit 1
fi
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0
for dll in tests/*/bin/Debug/*.Tests.dll; do
  out=$(cd "$(dirname "$dll")" && timeout 900 mono "$runner" "$(basename "$dll")" -noshadow -parallel none 2>&1)
  echo "$out"
  sum=$(echo "$out" | grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" | tail -1)
  if [ -z "$sum" ]; then failed=$((failed + 1)); continue; fi
  read -r total errors fails < <(echo "$sum" | grep -oE "[0-9]+" | tr '\n' ' ')
  passed=$((passed + total - fails)); failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
