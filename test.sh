#!/usr/bin/env bash
# Builds the tests and runs them, one at a time, against the site start.sh serves (start it first).
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
dotnet build "$root/tests/Tests.vbproj" -nologo -v q
set +e
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  "$root/tests/bin/Tests.dll" -parallel none -noshadow | tee "$root/.run/tests.log"
status=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' "$root/.run/tests.log" |
  while read -r total errors failed; do echo "$((total - errors - failed)) passed, $((errors + failed)) failed"; done
exit "$status"
