#!/usr/bin/env bash
# Builds everything, then runs all tests under Mono in a network namespace of their own (there the
# host name that CTcp binds to resolves to 127.0.0.1 only) with an Xvfb display of their own.
set -e
cd "$(dirname "$0")"
./build.sh
export MONO_REGISTRY_PATH="$PWD/bin/registry"
export XUNIT="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
unshare --net bash -c '
  set -o pipefail
  ip link set lo up
  rm -f bin/display
  Xvfb -displayfd 3 -nolisten tcp 3>bin/display 2>bin/xvfb.log & xvfb=$!
  until [ -s bin/display ]; do
    kill -0 $xvfb 2>/dev/null || { cat bin/xvfb.log; exit 1; }
    sleep 0.1
  done
  DISPLAY=:$(cat bin/display) timeout 900 mono "$XUNIT" bin/PelderenTests.dll -noshadow -parallel none | tee bin/tests.log
  rc=$?
  kill $xvfb
  exit $rc'
rc=$?
sed -n "s/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p" bin/tests.log |
  { read -r total errors failed skipped; echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; }
exit $rc
