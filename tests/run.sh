#!/usr/bin/env bash
# The test command: builds the program, its stand-ins and the tests, brings up PostgreSQL with
# fresh databases, Xvfb (when there is no display) and the mail stand-in, and runs the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
bash db/setup.sh --reset
dotnet build stubs/SmtpStandIn/SmtpStandIn.vbproj -nologo -v q
bash stubs/SmtpStandIn/certificado.sh
dotnet build tests/Tests.vbproj -nologo -v q
export LANG=es_PE.UTF-8 MONO_IOMAP=all TEDEF_CORREOS="$(pwd)/correos"
pids=""
trap 'kill $pids 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  pids="$pids $!"
  export DISPLAY=:99
fi
rm -rf "$TEDEF_CORREOS"
# A stand-in left over from an earlier run would hold the port.
pkill -f "SmtpStandIn.exe 2525" || true
mono stubs/SmtpStandIn/bin/Debug/net48/SmtpStandIn.exe 2525 "$TEDEF_CORREOS" stubs/SmtpStandIn/bin/localhost.pfx >/dev/null &
pids="$pids $!"
for i in $(seq 50); do
  [ -e "/tmp/.X11-unix/X${DISPLAY#*:}" ] && (echo > /dev/tcp/127.0.0.1/2525) 2>/dev/null && break
  sleep 0.2
done
timeout 1200 mono tests/bin/Debug/net48/Tests.exe
