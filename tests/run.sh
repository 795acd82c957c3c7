#!/usr/bin/env bash
# Builds the library and runs all tests on a clean checkout: installs the proxies the tests
# start, makes the mail server's self-signed certificate for localhost and trusts it through
# SSL_CERT_FILE, which .NET reads when the process starts.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v microsocks >/dev/null || ! command -v tinyproxy >/dev/null; then
  SUDO=""; [ "$(id -u)" = 0 ] || SUDO=sudo
  $SUDO apt-get update && $SUDO apt-get install -y microsocks tinyproxy
fi
mkdir -p .test-cert
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
  -keyout .test-cert/key.pem -out .test-cert/cert.pem 2>/dev/null
cat /etc/ssl/certs/ca-certificates.crt .test-cert/cert.pem > .test-cert/trust.pem
export SSL_CERT_FILE="$PWD/.test-cert/trust.pem" MAILSERVER_CERT="$PWD/.test-cert/cert.pem" MAILSERVER_KEY="$PWD/.test-cert/key.pem"
dotnet test tests
