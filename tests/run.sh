#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono (inside Xvfb where present); prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
dotnet build Tests.vbproj -c Debug -nologo -v q || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
export GUARDATA_PG="${GUARDATA_PG:-Host=127.0.0.1;Username=guardata;Password=guardata;Database=guardata}"
rm -f bin/results.xml
xvfb=""; command -v xvfb-run >/dev/null && xvfb="xvfb-run -a"
$xvfb mono "$runner" bin/Debug/net48/tests.dll -xml bin/results.xml -noshadow "$@"
rc=$?
total=$(grep -o 'total="[0-9]*"' bin/results.xml | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' bin/results.xml | head -1 | tr -dc 0-9)
total=${total:-0}; failed=${failed:-0}
passed=$(grep -o ' passed="[0-9]*"' bin/results.xml | head -1 | tr -dc 0-9)
echo "${passed:-0} passed, $failed failed"
[ "$total" -gt 0 ] && [ "$failed" -eq 0 ] && [ $rc -eq 0 ]
