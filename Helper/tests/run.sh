#!/usr/bin/env bash
# Builds Helper.exe and its tests, runs the tests under Mono (on Xvfb when there is no
# display) and ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
dotnet build HelperTests.vbproj -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The tests that run in this process keep their documents under a HOME of their own.
export HOME="$(mktemp -d)" MONO_IOMAP=all
xvfb=(); [ -n "${DISPLAY:-}" ] || xvfb=(xvfb-run -a -s "-screen 0 1280x1024x24")
"${xvfb[@]}" mono "$runner" bin/Debug/net48/HelperTests.exe -noshadow -parallel none 2>&1 | tee "$HOME/xunit.log"
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$HOME/xunit.log" | tail -1)
read -r total errors failed skipped <<<"$(echo "$summary" | tr -dc '0-9 ' | tr -s ' ')"
total=${total:-0}; errors=${errors:-1}; failed=${failed:-0}; skipped=${skipped:-0}
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
[ "$total" -gt 0 ] && [ "$((failed + errors))" -eq 0 ]
