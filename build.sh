#!/usr/bin/env bash
# Installs what is missing, then builds Pelderen, the stand-ins, the example and the tests into bin/.
set -e
cd "$(dirname "$0")"
need=()
dpkg -s mono-devel >/dev/null 2>&1 || need+=(mono-devel)
command -v gcc >/dev/null || need+=(gcc)
command -v Xvfb >/dev/null || need+=(xvfb)
command -v xdotool >/dev/null || need+=(xdotool)
command -v ip >/dev/null || need+=(iproute2)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
dotnet build tests/PelderenTests/PelderenTests.vbproj -o bin -nologo -v q -clp:ErrorsOnly
dotnet build examples/PelderenHost/PelderenHost.vbproj -o bin -nologo -v q -clp:ErrorsOnly
gcc -shared -fPIC -o bin/libkernel32.so stubs/ifilter/kernel32.c -ldl
gcc -shared -fPIC -o bin/libtxtfilter.so stubs/ifilter/txtfilter.c
stubs/ifilter/register.sh bin/registry bin/libtxtfilter.so
