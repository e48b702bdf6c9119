#!/usr/bin/env bash
# Makes the certificates that the TLS stand-ins in stubs/ and the tests use, into stubs/certs/ (git ignores it):
# a small CA, and server certificates signed by it (CN=BRAMEVEX-Shift4 for the Shift4 gateway stand-in,
# CN=PPCSignedByCA2 for the PC Charge stand-in, CN=localhost, O=Elavon for the Fusebox and terminal stand-ins),
# each naming localhost and exported as PFX in the form that Mono reads; then trusts the CA for Mono (ElriRia
# checks each server's chain and name).
# Running it again is harmless: what exists is kept. A new CA gets a name of its own, so that one made by
# an earlier checkout and trusted then does not stand in its way.
set -e
cd "$(dirname "$0")"
mkdir -p certs
cd certs
[ -f ca.crt ] || openssl req -x509 -newkey rsa:2048 -nodes -keyout ca.key -out ca.crt -days 3650 -subj "/CN=ElriRia stand-in CA $(date +%Y%m%d%H%M%S)" 2>/dev/null
server() {
  [ -f "$1.pfx" ] && return
  printf 'basicConstraints=CA:FALSE\nsubjectAltName=DNS:localhost,IP:127.0.0.1\n' > "$1.ext"
  openssl req -newkey rsa:2048 -nodes -keyout "$1.key" -out "$1.csr" -subj "$2" 2>/dev/null
  openssl x509 -req -in "$1.csr" -CA ca.crt -CAkey ca.key -CAcreateserial -days 825 -extfile "$1.ext" -out "$1.crt" 2>/dev/null
  openssl pkcs12 -export -in "$1.crt" -inkey "$1.key" -out "$1.pfx" -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
}
server shift4 "/CN=BRAMEVEX-Shift4"
server pccharge "/CN=PPCSignedByCA2"
server elavon "/CN=localhost/O=Elavon"
cert-sync --user ca.crt > /dev/null
