#!/bin/bash
# Installs what is missing, builds, starts the stand-ins from stubs/ and runs the tests.
cd "$(dirname "$0")"
BAZA_OD_NOWA=1 PROJEKTY_DODATKOWE=tests/Tests.vbproj source stubs/srodowisko.sh
set +e
DOM=$(mktemp -d)
HOME=$DOM xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe \
  tests/bin/Release/net48/Tests.dll -parallel none -noshadow "$@" | tee "$DOM/wynik.txt"
WYNIK=${PIPESTATUS[0]}
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$DOM/wynik.txt" |
  while read T E F S; do echo "$((T - E - F - S)) passed, $((E + F)) failed, $S skipped"; done
pkill -f "ERLI.exe 18089" || true
exit $WYNIK
