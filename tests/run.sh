#!/usr/bin/env bash
# Runs every test assembly under Mono with the xunit console runner; the last line gives the totals.
cd "$(dirname "$0")/.."
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0
for dll in tests/Zenvito.Tests/bin/Debug/Zenvito.Tests.dll tests/Sellaro.Tests/bin/Debug/Sellaro.Tests.dll; do
  [ -f "$dll" ] || continue
  out=$(mono "$runner" "$dll" -noshadow "$@" 2>&1)
  echo "$out"
  totals=$(echo "$out" | grep -Eo "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" | tail -1)
  if [ -z "$totals" ]; then failed=$((failed + 1)); continue; fi
  read -r t e f s <<< "$(echo "$totals" | grep -Eo "[0-9]+" | tr '\n' ' ')"
  passed=$((passed + t - e - f - s)); failed=$((failed + e + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
