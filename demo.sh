#!/usr/bin/env bash
# Starts MifareDemo with the reader stand-in on a port (COM5 unless one is given), under Xvfb where
# there is no display. The stand-in ends, taking its port away, when the demo ends. NCF_HANDHELD=1
# stands in the HP handheld too (stubs/native).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build CYTERENNCF.sln -nologo -v q >&2
export MONO_IOMAP=all MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$HOME/.mono/registry}"
if [ -n "${NCF_HANDHELD:-}" ]; then
  bash stubs/native/build.sh
  export LD_LIBRARY_PATH="$PWD/stubs/native/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
  mkdir -p "$MONO_REGISTRY_PATH/LocalMachine/system/currentcontrolset/control/power/state/suspend/{98C5250D-C29A-4985-AE5F-AFE5367E5006}"
fi
exec 3> >(exec mono stubs/ReaderStandIn/bin/Debug/net48/ReaderStandIn.exe "${1:-COM5}")
demo=MifareDemo/bin/Debug/net48/MifareDemo.exe
if [ -n "${DISPLAY:-}" ]; then mono "$demo"; else xvfb-run -a mono "$demo"; fi
