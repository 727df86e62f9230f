#!/usr/bin/env bash
# Runs every test assembly under Mono with the xunit console runner; the last line gives the totals.
# Output streams as the tests run; an assembly that outlasts its time limit counts as failed.
cd "$(dirname "$0")/.."
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
log=$(mktemp)
passed=0; failed=0
for dll in tests/Zenvito.Tests/bin/Debug/Zenvito.Tests.dll tests/Sellaro.Tests/bin/Debug/Sellaro.Tests.dll; do
  [ -f "$dll" ] || continue
  timeout -k 10 "${TEST_TIMEOUT:-900}" mono "$runner" "$dll" -noshadow -verbose "$@" 2>&1 | tee "$log"
  totals=$(grep -Eo "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" "$log" | tail -1)
  if [ -z "$totals" ]; then echo "$dll: no totals (timed out or crashed)"; failed=$((failed + 1)); continue; fi
  read -r t e f s <<< "$(echo "$totals" | grep -Eo "[0-9]+" | tr '\n' ' ')"
  passed=$((passed + t - e - f - s)); failed=$((failed + e + f))
done
rm -f "$log"
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
