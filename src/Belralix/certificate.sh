#!/usr/bin/env bash
# Makes the localhost certificate that Mono's HttpListener serves on a port: DIR/PORT.cer and
# DIR/PORT.pvk, from the PEM pair DIR/PORT.pem (key) and DIR/PORT.pem.crt. Mono's TLS cannot use a
# key with a part shorter than its full length (it writes it with a leading zero byte, which the
# TLS library refuses), so such a key is made again. The subject holds the time it was made: cert-sync
# keeps a trusted certificate under its subject's hash, and drops a new one of the same subject.
# Usage: certificate.sh PORT DIR [DAYS]
set -euo pipefail
port=$1 dir=$2 days=${3:-3650}
key=$dir/$port.pem
mkdir -p "$dir"
short() {
  openssl rsa -in "$key" -noout -text | awk '
    function check() { sub(/^00/, "", hex); if ((name == "privateExponent:" && length(hex) < 512) || (name ~ /^(prime[12]|exponent[12]|coefficient):$/ && length(hex) < 256)) found = 1 }
    /^[a-zA-Z]/ { check(); name = $1; hex = ""; next }
    { gsub(/[ :]/, ""); hex = hex $0 }
    END { check(); exit !found }'
}
while
  openssl req -x509 -newkey rsa:2048 -nodes -days "$days" -subj "/CN=localhost/OU=$(date +%s%N)" -keyout "$key" -out "$key.crt" 2>/dev/null
  short
do :; done
openssl x509 -in "$key.crt" -outform DER -out "$dir/$port.cer"
openssl rsa -in "$key" -outform PVK -pvk-none -out "$dir/$port.pvk" 2>/dev/null
