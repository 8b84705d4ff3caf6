#!/usr/bin/env bash
# Builds everything, starts the services and runs the xunit tests under Mono; ends with the line
# "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
bash scripts/build.sh || exit 1
source scripts/services.sh
PKGS="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
# The runner runs beside the tests, so the program finds TALTATIX.UDL and App.config's settings.
OUT=tests/bin/Release
cp "$PKGS"/xunit.runner.console/2.9.3/tools/net48/* "$OUT"/
cp src/App.config "$OUT"/xunit.console.exe.config
mono "$OUT"/xunit.console.exe "$OUT"/CloudService.Tests.dll -noappdomain -parallel none "$@" 2>&1 | tee /tmp/cloudservice-tests.log
rc=${PIPESTATUS[0]}
line=$(grep -a "Total:" /tmp/cloudservice-tests.log | tail -1)
num() { echo "$line" | sed -n "s/.*$1: \([0-9]*\).*/\1/p"; }
total=$(num Total); failed=$(( $(num Failed) + $(num Errors) )); skipped=$(num Skipped)
echo "$(( ${total:-0} - failed - ${skipped:-0} )) passed, $failed failed"
[ "$rc" -eq 0 ] && [ "${total:-0}" -gt 0 ]
