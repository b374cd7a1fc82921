#!/usr/bin/env bash
# Builds the native stand-ins for the handheld's system libraries into stubs/native/lib, under the
# names Mono probes: libcoredll.so (coredll.dll), libIphlpapi.so (Iphlpapi), libipaqutil.so
# (ipaqutil.dll). Mono finds them only when LD_LIBRARY_PATH includes that folder.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p lib
gcc -shared -fPIC -O2 -Wall -Wno-unused-parameter -o lib/libcoredll.so coredll.c -ldl
gcc -shared -fPIC -O2 -Wall -o lib/libIphlpapi.so iphlpapi.c
gcc -shared -fPIC -O2 -Wall -o lib/libipaqutil.so ipaqutil.c
