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
  "$here/certificate.sh" "$port" "$certs"
  cert-sync --user "$certs/$port.pem.crt" >/dev/null
  rm "$certs/$port.pem" "$certs/$port.pem.crt"
fi
export BIOMETRIZE_DEVICES=${BIOMETRIZE_DEVICES:-$PWD/devices}
export MONO_IOMAP=all
cd "$here/bin/Debug"
exec xvfb-run -a mono Belralix.exe
