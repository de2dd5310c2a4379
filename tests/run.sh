#!/usr/bin/env bash
# Builds the library and runs its tests under Xvfb through Mono: first the main tests, then
# the picture tests (tests/Pictures) in a test process of their own, since Magick.NET's native
# library must load before System.Drawing's libgdiplus. Prints "N passed, N failed" summed over
# both runs and exits non-zero if either run fails.
cd "$(dirname "$0")"
log=$(mktemp)
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test FenreVel.Tests.vbproj "$@" 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
xvfb-run -a -s "-noreset -screen 0 1280x1024x24" dotnet test Pictures/FenreVel.Pictures.Tests.vbproj "$@" 2>&1 | tee -a "$log"
rc2=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | grep -oE '[0-9]+' | awk '{s+=$1} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | grep -oE '[0-9]+' | awk '{s+=$1} END {print s+0}')
echo "$passed passed, $failed failed"
rm -f "$log"
[ "$rc" -ne 0 ] && exit $rc
exit $rc2
