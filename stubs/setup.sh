#!/usr/bin/env bash
# Installs what the program and its tests need on Debian, sets up the stand-ins of stubs/ and builds them,
# then starts the licence server's stand-in (HTTPS on 127.0.0.1:443).
set -e
cd "$(dirname "$0")/.."
packages="mono-complete ca-certificates-mono xvfb xauth sqlite3 openssl"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
fi
# The names of the licence server and of the SIP servers point at this machine, the two proxies at loopback
# addresses of their own.
grep -q www.license-server.example /etc/hosts || printf '%s\n' "127.0.0.1 www.license-server.example sip.netvoip.ch" \
  "127.0.0.2 fs1.ims.swisscom.ch" "127.0.0.3 b2bsip001.upc-cablecom.ch" >> /etc/hosts
# A self-signed certificate for the licence server, made once a machine, which it (and Mono) trusts. Mono
# finds a trusted certificate by its subject, so each is made with a subject of its own.
cert=/var/lib/license-server-stub
if [ ! -f $cert/server.pfx ]; then
  mkdir -p $cert
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=www.license-server.example/O=Stand-in $(date +%s)" \
    -addext subjectAltName=DNS:www.license-server.example -keyout $cert/server.key -out $cert/server.crt 2>/dev/null
  openssl pkcs12 -export -legacy -in $cert/server.crt -inkey $cert/server.key -out $cert/server.pfx -passout pass:stub
  cp $cert/server.crt /usr/local/share/ca-certificates/license-server-stub.crt
  update-ca-certificates >/dev/null
fi
dotnet build -v q -nologo stubs/LicenseServer
dotnet build -v q -nologo src
# The licence server's stand-in, started anew so that it serves the certificate trusted now.
pkill -f LicenseServer.exe || true
nohup mono stubs/LicenseServer/bin/Debug/net48/LicenseServer.exe $cert/server.pfx >/tmp/license-server.log 2>&1 &
for i in $(seq 40); do (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && break; sleep 0.25; done
