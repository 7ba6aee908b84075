#!/bin/bash
# Stand-in for the user's USB signing token: makes a software test certificate (RSA 2048,
# subject CN=<name>, UID=MST:<taxcode>, valid from yesterday for one year, key usage
# digitalSignature + nonRepudiation) with openssl, packs it with its key into a PFX, and imports
# both into Mono's CurrentUser\My store, where SignTokenEx finds it through X509Store.
# Usage: stubs/make-cert.sh <taxcode> <CN> [output dir]   (PFX password: env CERT_PWD, default 123456)
set -e
TAX="$1"; CN="$2"; OUT="${3:-.}"; PWD_PFX="${CERT_PWD:-123456}"
if [ -z "$TAX" ] || [ -z "$CN" ]; then echo "usage: $0 <taxcode> <CN> [output dir]" >&2; exit 1; fi
mkdir -p "$OUT"
BASE="$OUT/token_$TAX"
CONF="$BASE.cnf"
cat > "$CONF" <<CNF
[req]
distinguished_name = dn
prompt = no
string_mask = utf8only
[dn]
CN = $CN
UID = MST:$TAX
[ext]
basicConstraints = critical, CA:FALSE
keyUsage = critical, digitalSignature, nonRepudiation
subjectKeyIdentifier = hash
CNF
# Mono's key store loses a key whose private exponent is shorter than its modulus, or whose p, q, dp, dq
# or qinv is shorter than half of it (leading zero bytes): draw again
key_ok() { openssl rsa -in "$1" -traditional -outform DER 2>/dev/null | openssl asn1parse -inform DER 2>/dev/null | sed -n 's/.*INTEGER *://p' | sed 's/^\(00\)*//' |
  awk '{l[NR]=length($0)/2} END{exit !(NR==9 && l[4]==l[2] && l[5]*2==l[2] && l[6]*2==l[2] && l[7]*2==l[2] && l[8]*2==l[2] && l[9]*2==l[2])}'; }
until openssl genrsa -out "$BASE.key" 2048 2>/dev/null && key_ok "$BASE.key"; do :; done
openssl req -new -utf8 -key "$BASE.key" -config "$CONF" -out "$BASE.csr"
# "openssl ca" (throwaway database) because it takes explicit start/end dates: yesterday .. +1 year
D=$(mktemp -d); touch "$D/index.txt"; openssl rand -hex 16 | sed 's/^[89a-f]/5/' > "$D/serial"
cat > "$D/ca.cnf" <<CA
[ca]
default_ca = c
[c]
database = $D/index.txt
serial = $D/serial
new_certs_dir = $D
default_md = sha256
policy = p
unique_subject = no
[p]
CN = supplied
UID = supplied
CA
openssl ca -batch -selfsign -config "$D/ca.cnf" -keyfile "$BASE.key" -in "$BASE.csr" -utf8 -preserveDN -notext \
  -startdate "$(date -u -d '1 day ago' +%Y%m%d%H%M%SZ)" -enddate "$(date -u -d '1 year' +%Y%m%d%H%M%SZ)" \
  -extfile "$CONF" -extensions ext -out "$BASE.crt" 2>"$D/err" || { cat "$D/err" >&2; exit 1; }
rm -rf "$D"
# classic PKCS#12 ciphers (3DES/SHA1) for Mono; -add puts the certificate into My, -importKey its key into
# Mono's keypair store, so X509Store-loaded certificates have HasPrivateKey = True
openssl pkcs12 -export -in "$BASE.crt" -inkey "$BASE.key" -name "$CN" -passout "pass:$PWD_PFX" \
  -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -out "$BASE.pfx" 2>/dev/null \
  || openssl pkcs12 -export -legacy -in "$BASE.crt" -inkey "$BASE.key" -name "$CN" -passout "pass:$PWD_PFX" -out "$BASE.pfx"
certmgr -add -c -p "$PWD_PFX" My "$BASE.pfx" >/dev/null
certmgr -importKey -p "$PWD_PFX" My "$BASE.pfx" >/dev/null
# a real token's certificate chains to a CA the machine trusts: the stand-in is trusted itself (CurrentUser\Root)
certmgr -add -c Trust "$BASE.crt" >/dev/null
rm -f "$BASE.csr" "$CONF"
echo "serial=$(openssl x509 -in "$BASE.crt" -noout -serial | cut -d= -f2) pfx=$BASE.pfx"
