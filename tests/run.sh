#!/usr/bin/env bash
# Builds the library and runs its tests under Xvfb through Mono; prints "N passed, N failed"
# and exits with dotnet test's code.
cd "$(dirname "$0")"
log=$(mktemp)
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test FenreVel.Tests.vbproj "$@" 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | grep -oE '[0-9]+' | awk '{s+=$1} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | grep -oE '[0-9]+' | awk '{s+=$1} END {print s+0}')
echo "$passed passed, $failed failed"
rm -f "$log"
exit $rc
