#!/bin/bash
# Stand-in for the public certificates of login.microsoftonline.com and smtp.office365.com:
# a local CA and one server certificate per host, in $STUBS_RUN/certs; the CA is made trusted for Mono.
set -e
D="${STUBS_RUN:-/tmp/comprobarreservas-run}/certs"
mkdir -p "$D" && cd "$D"
if [ ! -f ca.pem ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Stand-in CA $(openssl rand -hex 4)" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout ca.key -out ca.pem 2>/dev/null
fi
for h in login.microsoftonline.com smtp.office365.com; do
  [ -f "$h.pem" ] && continue
  openssl req -newkey rsa:2048 -nodes -subj "/CN=$h" -keyout "$h.key" -out "$h.csr" 2>/dev/null
  printf 'subjectAltName=DNS:%s\nbasicConstraints=CA:FALSE\nkeyUsage=digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n' "$h" > "$h.ext"
  openssl x509 -req -in "$h.csr" -CA ca.pem -CAkey ca.key -CAcreateserial -days 825 -sha256 -extfile "$h.ext" -out "$h.pem" 2>/dev/null
  rm -f "$h.csr" "$h.ext"
done
# Mono checks TLS against its own stores (~/.config/.mono/certs, new-certs); cert-sync makes them hold just this CA.
# (The CA name is unique: cert-sync drops a new CA whose subject hash equals the one it replaces.)
command -v cert-sync >/dev/null && cert-sync --quiet --user ca.pem
# .NET (net10) clients use OpenSSL's store: point them at it with SSL_CERT_FILE="$D/ca.pem" if one ever needs it.
echo "$D"
