#!/usr/bin/env bash
# The start command: builds the program, brings up PostgreSQL (databases created and seeded the
# first time) and the mail stand-in, and opens the main window on $DISPLAY (Xvfb :99 when unset).
set -euo pipefail
cd "$(dirname "$0")"
bash db/setup.sh
dotnet build src/ValidadorTEDEF.vbproj -nologo -v q
dotnet build stubs/SmtpStandIn/SmtpStandIn.vbproj -nologo -v q
# The mail stand-in speaks TLS with a certificate for localhost, made once and trusted by Mono.
cert=stubs/SmtpStandIn/bin/localhost
if [ ! -f $cert.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
    -keyout $cert.key -out $cert.crt 2>/dev/null
  openssl pkcs12 -export -legacy -passout pass: -inkey $cert.key -in $cert.crt -out $cert.pfx
  cert-sync --user $cert.crt >/dev/null
fi
export LANG=es_PE.UTF-8 MONO_IOMAP=all
pids=""
trap 'kill $pids 2>/dev/null' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  pids="$pids $!"
  export DISPLAY=:99
fi
mono stubs/SmtpStandIn/bin/Debug/net48/SmtpStandIn.exe 2525 "$(pwd)/correos" $cert.pfx >/dev/null &
pids="$pids $!"
mono src/bin/Debug/net48/ValidadorTEDEF.exe
