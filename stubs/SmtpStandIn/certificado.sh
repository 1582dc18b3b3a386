#!/usr/bin/env bash
# The mail stand-in speaks TLS with a certificate for localhost, made once (bin/localhost.pfx)
# and trusted by Mono for the user who runs this. Run from the project's root. Each certificate gets
# its own subject: Mono's store names a trusted certificate by its subject, and a second one with
# the same subject, added later, leaves neither of them trusted.
set -euo pipefail
cert=stubs/SmtpStandIn/bin/localhost
if [ ! -f $cert.pfx ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost/OU=SmtpStandIn $(date +%s)" -addext subjectAltName=DNS:localhost \
    -keyout $cert.key -out $cert.crt 2>/dev/null
  openssl pkcs12 -export -legacy -passout pass: -inkey $cert.key -in $cert.crt -out $cert.pfx
  cert-sync --user $cert.crt >/dev/null
fi
