#!/usr/bin/env bash
# Builds every part, stand-in and test project, then runs every test assembly under Mono
# (under Xvfb, for the Windows Forms tests). Exits non-zero when the build or any test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build suite.slnx -nologo -v q -clp:ErrorsOnly || exit 1
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452" -name xunit.console.exe | head -n 1)
passed=0; failed=0; status=0
for dll in tests/*/bin/Debug/*Tests.dll; do
  log=$(mktemp)
  xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" "$dll" -parallel none -noshadow 2>&1 | tee "$log"
  [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
  line=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' "$log" | tail -n 1)
  [ -n "$line" ] || status=1
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
  fails=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line"); skips=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
  passed=$((passed + ${total:-0} - ${fails:-0} - ${skips:-0})); failed=$((failed + ${fails:-0} + ${errors:-0}))
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && exit $status || exit 1
