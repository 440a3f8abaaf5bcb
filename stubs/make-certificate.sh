#!/usr/bin/env bash
# Stand-in support, not part of the product: makes the TLS certificate of the stand-in mail
# server (stubs/cert/standin.pfx, password "standin") and has Mono trust it for this user.
set -euo pipefail
dir="$(cd "$(dirname "$0")" && pwd)/cert"
mkdir -p "$dir"
[ -f "$dir/standin.pfx" ] && exit 0
# A subject of its own, so that Mono does not take an older stand-in certificate for its issuer.
# 127.0.0.2 (logi's second try in the tests) is a DNS name too: Mono matches a host given as an
# address against the DNS names.
openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost/OU=stand-in $(date +%s%N)" \
  -addext "subjectAltName=DNS:localhost,DNS:127.0.0.2,IP:127.0.0.1" -keyout "$dir/key.pem" -out "$dir/cert.pem" 2>/dev/null
openssl pkcs12 -export -in "$dir/cert.pem" -inkey "$dir/key.pem" -out "$dir/standin.pfx" -passout pass:standin \
  -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
cert-sync --user "$dir/cert.pem" >/dev/null
