#!/usr/bin/env bash
# Prepares this machine for the AR server stand-in (stubs/ArServer): maps api.dalrelio.example and
# ar.dalrelio.example to 127.0.0.1 in /etc/hosts, makes a local CA and a server certificate for
# both names in /var/lib/dalrelio-ar (or $DALRELIO_AR_CERTS; one per machine, never in the
# repository), and makes the system and Mono trust that CA. Skips what is already done. Needs
# root (install.sh runs it).
set -euo pipefail
cd "$(dirname "$0")/.."
hosts="api.dalrelio.example ar.dalrelio.example"
if ! grep -q "ar.dalrelio.example" /etc/hosts; then
  echo "127.0.0.1 $hosts" >> /etc/hosts
fi

dir="${DALRELIO_AR_CERTS:-/var/lib/dalrelio-ar}"
mkdir -p "$dir"
if [ ! -f "$dir/server.pfx" ]; then
  # The CA gets a subject of its own: Mono files trusted CAs by subject hash.
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Dalrelio AR local CA $(date +%s)-$$" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout "$dir/ca.key" -out "$dir/ca.crt" 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=api.dalrelio.example" \
    -keyout "$dir/server.key" -out "$dir/server.csr" 2>/dev/null
  printf 'subjectAltName=DNS:api.dalrelio.example,DNS:ar.dalrelio.example\nextendedKeyUsage=serverAuth\nbasicConstraints=CA:FALSE\n' > "$dir/server.ext"
  openssl x509 -req -in "$dir/server.csr" -CA "$dir/ca.crt" -CAkey "$dir/ca.key" -CAcreateserial \
    -days 3650 -sha256 -extfile "$dir/server.ext" -out "$dir/server.crt" 2>/dev/null
  # Mono reads only the older PKCS#12 ciphers.
  openssl pkcs12 -export -in "$dir/server.crt" -inkey "$dir/server.key" -certfile "$dir/ca.crt" \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:dalrelio -out "$dir/server.pfx"
  rm -f "$dir/ca.key" "$dir/server.csr" "$dir/server.ext"
fi

# Trust: the system bundle, then Mono's store from it.
fingerprint=$(openssl x509 -in "$dir/ca.crt" -noout -fingerprint -sha256 | cut -d= -f2 | tr -d :)
if [ ! -f /usr/local/share/ca-certificates/dalrelio-ar-local-ca.crt ] || \
   ! cmp -s "$dir/ca.crt" /usr/local/share/ca-certificates/dalrelio-ar-local-ca.crt || \
   [ "$(cat "$dir/trusted" 2>/dev/null)" != "$fingerprint" ]; then
  cp "$dir/ca.crt" /usr/local/share/ca-certificates/dalrelio-ar-local-ca.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null
  echo "$fingerprint" > "$dir/trusted"
fi
