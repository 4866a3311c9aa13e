#!/bin/bash
# Points the Gmail and site host names at this machine and makes a certificate for the
# stand-in server that Mono trusts (see ../README.md). Run as root; safe to run again.
set -e
cd "$(dirname "$0")"
grep -q "gmail.google.com" /etc/hosts || echo "127.0.0.1 www.google.com gmail.google.com pgtgm.example" >> /etc/hosts
if [ ! -f cert/standin.pfx ]; then
  mkdir -p cert
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=www.google.com" \
    -addext "subjectAltName=DNS:www.google.com,DNS:gmail.google.com,DNS:pgtgm.example" \
    -addext "basicConstraints=critical,CA:TRUE" -keyout cert/key.pem -out cert/cert.pem 2>/dev/null
  openssl pkcs12 -export -in cert/cert.pem -inkey cert/key.pem -out cert/standin.pfx -passout pass:pgtgm \
    -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
fi
# Replacing an older certificate of the same name can leave Mono's store without either, so
# the sync runs twice.
cert-sync --user cert/cert.pem >/dev/null
cert-sync --user cert/cert.pem >/dev/null
