#!/usr/bin/env bash
# Builds every part and runs the tests (needs a display: run it under xvfb-run -a where there is none).
# The tests in category Handheld run in a second pass, with the handheld's native stand-ins.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build CYTERENNCF.sln -nologo -v q
bash stubs/native/build.sh
nunit=~/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe
log=$(mktemp)
mono $nunit tests/bin/Debug/net48/Tests.dll --inprocess --noresult --where "cat != Handheld" | tee "$log"
LD_LIBRARY_PATH="$PWD/stubs/native/lib" mono $nunit tests/bin/Debug/net48/Tests.dll --inprocess --noresult --where "cat == Handheld" | tee -a "$log"
awk -F'[:,] *' '/Test Count:/ { p += $4; f += $6 } END { print p " passed, " f " failed" }' "$log"
rm -f "$log"
