#!/usr/bin/env bash
# Builds and starts the site (scripts/start.sh) and builds the tests, then runs them against it.
set -euo pipefail
source "$(dirname "$0")/env.sh"
bash "$ROOT/scripts/start.sh"
dotnet build "$ROOT/tests/Tests.vbproj" -nologo -v quiet -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
set +e
mono "$packages/xunit.runner.console/2.9.3/tools/net461/xunit.console.exe" "$ROOT/tests/bin/Debug/net461/Tests.dll" | tee "$ROOT/run/tests.log"
status=${PIPESTATUS[0]}
set -e
# The runner's summary, "Total: T, Errors: E, Failed: F, Skipped: S", as one plain line.
read -r total errors failed skipped < <(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$ROOT/run/tests.log" | tr -dc '0-9 ' | awk '{print $1, $2, $3, $4}')
echo "$((total - errors - failed - skipped)) passed, $((failed + errors)) failed"
exit "$status"
