#!/usr/bin/env bash
# Builds every part in the solution (and the native stand-in in stubs/native), then runs all
# tests under Mono. Ends with the line "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Dallaza.slnx -v q -nologo || { echo "0 passed, 1 failed"; exit 1; }
[ "${1:-}" = "--no-test" ] && exit 0
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)
passed=0; failed=0
for dll in tests/*/bin/Debug/*Tests.dll; do
  # The runner runs from the test folder, so that Application.StartupPath is that folder.
  cp "$runner"/* "$(dirname "$dll")/"
  out=$(cd "$(dirname "$dll")" && timeout 1200 xvfb-run -a mono xunit.console.exe "$(basename "$dll")" -noappdomain -parallel none 2>&1)
  rc=$?
  echo "$out"
  line=$(echo "$out" | grep -E "Total: [0-9]+" | tail -1)
  if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
  [ $rc -ne 0 ] && [ $f -eq 0 ] && [ $e -eq 0 ] && failed=$((failed + 1))
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ]
