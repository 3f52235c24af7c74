#!/bin/bash
# Sets up and starts the stand-in dictation service (https://localhost:443): packages, a local certificate
# authority and a certificate for localhost (trusted by the system store and by Mono), build, start in the background.
# Usage: sudo ./setup.sh         set up and start (does nothing that is already done)
#        sudo ./setup.sh stop    stop the server this script started
set -e
cd "$(dirname "$0")"
DIR=$PWD CERT=$PWD/.cert RUN=$PWD/.run URL=https://localhost/SCVmcServices/login
mkdir -p "$RUN"

if [ "$1" = stop ]; then
  [ -f "$RUN/server.pid" ] && kill "$(cat "$RUN/server.pid")" 2>/dev/null && echo "stopped $(cat "$RUN/server.pid")"
  rm -f "$RUN/server.pid"
  exit 0
fi

need=""
for p in openssl ca-certificates curl ca-certificates-mono; do dpkg -s $p >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $need; fi
command -v dotnet >/dev/null || { echo "setup.sh: the .NET SDK 10 (dotnet) is required" >&2; exit 1; }

# A local certificate authority and a certificate for localhost signed by it.
mkdir -p "$CERT"
if [ ! -f "$CERT/localhost.pfx" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=Dictation stand-in local CA $(date +%s%N)" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout "$CERT/ca.key" -out "$CERT/ca.crt"
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout "$CERT/localhost.key" -out "$CERT/localhost.csr"
  printf 'subjectAltName=DNS:localhost,IP:127.0.0.1\nbasicConstraints=CA:FALSE\nkeyUsage=critical,digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n' > "$CERT/localhost.ext"
  openssl x509 -req -in "$CERT/localhost.csr" -CA "$CERT/ca.crt" -CAkey "$CERT/ca.key" -CAcreateserial -days 825 \
    -extfile "$CERT/localhost.ext" -out "$CERT/localhost.crt"
  openssl pkcs12 -export -inkey "$CERT/localhost.key" -in "$CERT/localhost.crt" -certfile "$CERT/ca.crt" \
    -passout pass: -out "$CERT/localhost.pfx"
fi
# Trust the authority: system store, then Mono's store.
TRUSTED=/usr/local/share/ca-certificates/dictation-standin-ca-$(sha1sum "$CERT/ca.crt" | cut -c1-12).crt
if [ ! -f "$TRUSTED" ]; then
  cp "$CERT/ca.crt" "$TRUSTED"
  update-ca-certificates
  command -v cert-sync >/dev/null && cert-sync /etc/ssl/certs/ca-certificates.crt
fi

dotnet build -c Release -nologo -v q "$DIR/DictationServer.csproj"

if curl -s -o /dev/null "$URL"; then echo "stand-in dictation service already answers on https://localhost"; exit 0; fi
nohup dotnet "$DIR/bin/Release/net10.0/DictationServer.dll" >> "$RUN/server.log" 2>&1 &
echo $! > "$RUN/server.pid"
for i in $(seq 60); do
  if curl -s -o /dev/null "$URL"; then echo "stand-in dictation service started (pid $(cat "$RUN/server.pid"), log $RUN/server.log)"; exit 0; fi
  kill -0 "$(cat "$RUN/server.pid")" 2>/dev/null || break
  sleep 1
done
echo "setup.sh: the server did not answer; see $RUN/server.log" >&2; tail -20 "$RUN/server.log" >&2; exit 1
