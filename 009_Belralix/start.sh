#!/usr/bin/env bash
# Starts the biometric service (built by ./test.sh or dotnet build) on the prefix of its
# App.config, https://+:10000/ by default. Makes the localhost certificate that Mono's HttpListener
# serves when it is missing, and has this user's WebClient trust it. Device stand-ins read from
# $BIOMETRIZE_DEVICES (default: ./devices).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=${1:-10000}
certs=~/.config/.mono/httplistener
if [ ! -f "$certs/$port.cer" ] || [ ! -f "$certs/$port.pvk" ]; then
  mkdir -p "$certs"
  tmp=$(mktemp -d)
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -keyout "$tmp/key.pem" -out "$tmp/cert.pem" 2>/dev/null
  openssl x509 -in "$tmp/cert.pem" -outform DER -out "$certs/$port.cer"
  openssl rsa -in "$tmp/key.pem" -outform PVK -pvk-none -out "$certs/$port.pvk" 2>/dev/null
  cert-sync --user "$tmp/cert.pem" >/dev/null
  rm -r "$tmp"
fi
export BIOMETRIZE_DEVICES=${BIOMETRIZE_DEVICES:-$PWD/devices}
export MONO_IOMAP=all
cd "$here/src/bin/Debug"
exec xvfb-run -a mono Belralix.exe
