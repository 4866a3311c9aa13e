#!/bin/bash
# Installs what the program needs on Debian, builds it with the stand-ins of stubs/ and runs
# the tests under Mono. Run as root from anywhere; exits non-zero when a test fails.
set -e
cd "$(dirname "$0")"
PACKAGES="mono-devel libmono-system-windows-forms4.0-cil ca-certificates-mono xvfb xauth locales openssl xdg-utils"
if ! dpkg -s $PACKAGES >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $PACKAGES >/dev/null
fi
if ! locale -a | grep -qi "en_US.iso88591"; then
  sed -i 's/^# *en_US ISO-8859-1/en_US ISO-8859-1/' /etc/locale.gen
  grep -q "^en_US ISO-8859-1" /etc/locale.gen || echo "en_US ISO-8859-1" >> /etc/locale.gen
  locale-gen >/dev/null
fi
bash stubs/setup.sh

dotnet build stubs/GmailStandIn/GmailStandIn.vbproj -v q -nologo
dotnet build tests/Tests.vbproj -v q -nologo

if [ -z "$DISPLAY" ]; then
  Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
  XVFB=$!
  export DISPLAY=:99
  sleep 1
fi
export LANG=en_US.ISO-8859-1
set +e
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -noshadow | tee tests/bin/results.txt
RESULT=${PIPESTATUS[0]}
[ -n "$XVFB" ] && kill $XVFB 2>/dev/null
grep "Total:" tests/bin/results.txt | sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+).*/echo $((\1-\2-\3)) passed, $((\2+\3)) failed/' | bash
exit $RESULT
