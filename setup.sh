#!/usr/bin/env bash
# Installs what a fresh Debian machine lacks and puts two test certificates, with their keys,
# into Mono's CurrentUser\My store, trusting them as roots. Safe to run again.
set -euo pipefail
need=""
for p in mono-complete xvfb xauth openssl fonts-liberation; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

# Mono's btls drops a private key whose D, DP, DQ or InverseQ is shorter than the key asks for
# (HasPrivateKey is then false), so a key is made again until none of them is.
full_key() {
  openssl rsa -in "$1" -traditional -outform der 2>/dev/null | openssl asn1parse -inform der 2>/dev/null |
    awk -F: '/INTEGER/ { v[++n] = length($NF) } END { exit !(v[4] == 512 && v[7] == 256 && v[8] == 256 && v[9] == 256) }'
}

dir="$HOME/.security-test-certs"
mkdir -p "$dir"
have=$(certmgr -list -c My 2>/dev/null || true)
for entry in "A:0101234567" "B:0309876543"; do
  name=${entry%%:*}; mst=${entry#*:}
  case "$have" in *"MST:$mst"*) continue ;; esac
  until full_key "$dir/$name.key"; do
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -keyout "$dir/$name.key" -out "$dir/$name.pem" \
      -subj "/CN=Security Test $name/UID=MST:$mst/C=VN" 2>/dev/null
  done
  openssl pkcs12 -export -inkey "$dir/$name.key" -in "$dir/$name.pem" -out "$dir/$name.pfx" -passout pass:test \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1
  openssl x509 -in "$dir/$name.pem" -outform der -out "$dir/$name.cer"
  certmgr -importKey -c -p test My "$dir/$name.pfx" >/dev/null
  certmgr -add -c My "$dir/$name.cer" >/dev/null
done

# Verify_Sign accepts only signers whose chain ends at a trusted root; each test certificate is its own root.
trusted=$(certmgr -list -c Trust 2>/dev/null || true)
for name in A B; do
  case "$trusted" in *"CN=Security Test $name,"*) ;; *) certmgr -add -c Trust "$dir/$name.cer" >/dev/null ;; esac
done
