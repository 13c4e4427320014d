#!/usr/bin/env bash
# Builds every part of the suite; `./build.sh test` also runs every part's tests under mono.
set -euo pipefail
cd "$(dirname "$0")"
projects=$(ls -1 stubs/*/*.??proj 00*/src/*.??proj 00*/example/*.??proj 00*/tests/*.??proj 2>/dev/null || true)
for p in $projects; do
  echo "== build $p"
  dotnet build "$p" -nologo -v:q -clp:ErrorsOnly
done
[ "${1:-}" = test ] || exit 0

. stubs/crm/crm.sh start
runner="$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0 failed=0
for p in $(ls -1 00*/tests/*.??proj 2>/dev/null); do
  dll="$(dirname "$p")/bin/Debug/net48/$(basename "${p%.*}").dll"
  echo "== test $dll"
  out="$(mktemp)"
  xvfb-run -a mono "$runner" "$dll" -noshadow -parallel none 2>&1 | tee "$out" || true
  sum="$(grep -E '^ *=== TEST EXECUTION SUMMARY|Total: [0-9]+' "$out" | tail -1)"
  t=$(echo "$sum" | sed -n 's/.*Total: \([0-9]*\).*/\1/p'); f=$(echo "$sum" | sed -n 's/.*Failed: \([0-9]*\).*/\1/p')
  e=$(echo "$sum" | sed -n 's/.*Errors: \([0-9]*\).*/\1/p'); s=$(echo "$sum" | sed -n 's/.*Skipped: \([0-9]*\).*/\1/p')
  if [ -z "$t" ]; then failed=$((failed + 1)); continue; fi
  passed=$((passed + t - ${f:-0} - ${e:-0} - ${s:-0})); failed=$((failed + ${f:-0} + ${e:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
