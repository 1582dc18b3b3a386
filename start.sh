#!/usr/bin/env bash
# The start command: builds the program, brings up PostgreSQL (databases created and seeded the
# first time) and the mail stand-in, and opens the main window on $DISPLAY (Xvfb :99 when unset).
set -euo pipefail
cd "$(dirname "$0")"
bash db/setup.sh
dotnet build src/ValidadorTEDEF.vbproj -nologo -v q
dotnet build stubs/SmtpStandIn/SmtpStandIn.vbproj -nologo -v q
bash stubs/SmtpStandIn/certificado.sh
export LANG=es_PE.UTF-8 MONO_IOMAP=all
pids=""
trap 'kill $pids 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  pids="$pids $!"
  export DISPLAY=:99
fi
mono stubs/SmtpStandIn/bin/Debug/net48/SmtpStandIn.exe 2525 "$(pwd)/correos" stubs/SmtpStandIn/bin/localhost.pfx >/dev/null &
pids="$pids $!"
mono src/bin/Debug/net48/ValidadorTEDEF.exe
