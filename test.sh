#!/usr/bin/env bash
# Builds every part and runs the tests (needs a display: run it under xvfb-run -a where there is none).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build CYTERENNCF.sln -nologo -v q
mono ~/.nuget/packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe tests/bin/Debug/net48/Tests.dll --inprocess --noresult
