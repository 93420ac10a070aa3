#!/bin/bash
# Starts the small local stand-ins for two outside servers that can't be had here: the
# local-calling-guide XML service (ports 80/443) and the SMTP relay (port 587). Makes a local CA
# and a server certificate once, trusts the CA (system and Mono), points the host names at
# 127.0.0.1, builds stubs/StandIns.vbproj and (re)starts it with mono. Safe to run again.
set -euo pipefail
STUBS="$(cd "$(dirname "$0")" && pwd)"
STATE=/var/lib/almeria-stand-ins
SPOOL=${MAIL_SPOOL:-/var/spool/almeria-mail}
LOG=/var/log/almeria-stand-ins.log
PIDFILE=/run/almeria-stand-ins.pid
PFX_PASSWORD=almeria-stand-ins
NAMES="www.localcallingguide.com tls12.smtp.sendgrid.net smtp.sendgrid.net"

# Packages (mono-complete, openssl, ca-certificates-mono, curl) come from the main start.sh.

# Local CA and server certificate (made once)
mkdir -p "$STATE" "$SPOOL"
if [ ! -f "$STATE/ca.crt" ] || [ ! -f "$STATE/ca.key" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=AlmeRia Local Stand-in CA" \
    -addext "basicConstraints=critical,CA:TRUE" -addext "keyUsage=critical,keyCertSign,cRLSign" \
    -keyout "$STATE/ca.key" -out "$STATE/ca.crt"
  rm -f "$STATE/server.pfx"
fi
if [ ! -f "$STATE/server.pfx" ]; then
  SAN=$(for n in $NAMES; do printf 'DNS:%s,' "$n"; done); SAN=${SAN%,}
  openssl req -newkey rsa:2048 -nodes -subj "/CN=www.localcallingguide.com" \
    -keyout "$STATE/server.key" -out "$STATE/server.csr"
  printf 'subjectAltName=%s\nbasicConstraints=CA:FALSE\nkeyUsage=critical,digitalSignature,keyEncipherment\nextendedKeyUsage=serverAuth\n' \
    "$SAN" > "$STATE/server.ext"
  openssl x509 -req -in "$STATE/server.csr" -CA "$STATE/ca.crt" -CAkey "$STATE/ca.key" -CAcreateserial \
    -days 3650 -sha256 -extfile "$STATE/server.ext" -out "$STATE/server.crt"
  # Mono reads only the older PKCS#12 ciphers, not OpenSSL 3's AES/PBKDF2 default.
  openssl pkcs12 -export -inkey "$STATE/server.key" -in "$STATE/server.crt" -certfile "$STATE/ca.crt" \
    -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 \
    -out "$STATE/server.pfx" -passout "pass:$PFX_PASSWORD"
fi

# Trust the CA: update-ca-certificates adds it to /etc/ssl/certs, and the ca-certificates-mono
# hook (cert-sync) copies it into Mono's machine store.
CA_LINK=/usr/local/share/ca-certificates/almeria-stand-ins-ca.crt
if ! cmp -s "$STATE/ca.crt" "$CA_LINK"; then
  cp "$STATE/ca.crt" "$CA_LINK"
  update-ca-certificates
fi
# Make sure Mono's store has it even if the hook did not run (cert-sync skips known ones).
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt

# Host names -> 127.0.0.1 (the line is added once)
grep -q "almeria-stand-ins" /etc/hosts || echo "127.0.0.1 $NAMES # almeria-stand-ins" >> /etc/hosts

# Build
dotnet build "$STUBS/StandIns.vbproj" -c Release
EXE="$STUBS/bin/Release/StandIns.exe"

# (Re)start
if [ -f "$PIDFILE" ]; then
  kill "$(cat "$PIDFILE")" 2>/dev/null || true
  for i in $(seq 20); do kill -0 "$(cat "$PIDFILE")" 2>/dev/null || break; sleep 0.5; done
  rm -f "$PIDFILE"
fi
# Ports 80/443/587 must be free: nginx's stock default site (port 80) goes, as the main start.sh
# also removes it; anything else holding a port is reported.
if [ -e /etc/nginx/sites-enabled/default ]; then
  rm -f /etc/nginx/sites-enabled/default
  if pgrep -x nginx >/dev/null; then nginx -s reload; sleep 1; fi
fi
for port in 80 443 587; do
  if (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null; then
    echo "Port $port is held by another program; stop it first" >&2; exit 1
  fi
done
nohup mono "$EXE" --spool "$SPOOL" --data "$STUBS/exchanges.txt" \
  --cert "$STATE/server.pfx" --cert-password "$PFX_PASSWORD" >>"$LOG" 2>&1 &
echo $! > "$PIDFILE"

for port in 80 443 587; do
  for i in $(seq 60); do
    if [ "$port" = 443 ]; then
      # a whole HTTPS request, which also checks that the CA is trusted (curl uses /etc/ssl/certs)
      curl -s -o /dev/null https://www.localcallingguide.com/xmlprefix.php?npa=000 && break
    else
      (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break
    fi
    if ! kill -0 "$(cat "$PIDFILE")" 2>/dev/null; then
      echo "Stand-ins exited; see $LOG" >&2; tail -20 "$LOG" >&2; exit 1
    fi
    [ "$i" = 60 ] && { echo "Port $port did not open within 30 s; see $LOG" >&2; exit 1; }
    sleep 0.5
  done
done
kill -0 "$(cat "$PIDFILE")" 2>/dev/null || { echo "Stand-ins exited; see $LOG" >&2; exit 1; }
echo "Stand-ins are up (ports 80, 443, 587); mail spool $SPOOL"
