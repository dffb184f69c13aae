#!/usr/bin/env bash
# Builds every project and runs the tests under Mono with Xvfb; the last line is "N passed, N failed".
set -e
cd "$(dirname "$0")/.."
dotnet build Station.slnx -nologo -v q -clp:ErrorsOnly
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
set +e
xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -parallel none -noshadow | tee /tmp/station-tests.log
rc=${PIPESTATUS[0]}
sum=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' /tmp/station-tests.log | tail -1 | grep -o '[0-9]*' | tr '\n' ' ')
read total errors failed skipped <<< "$sum"
echo "$((${total:-0} - ${errors:-0} - ${failed:-0} - ${skipped:-0})) passed, $((${errors:-0} + ${failed:-0})) failed, ${skipped:-0} skipped"
[ -n "$sum" ] && exit $rc || exit 1
