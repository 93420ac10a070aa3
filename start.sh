#!/bin/bash
# Installs, builds and starts the site on a fresh Debian 12 machine. Safe to run again.
set -euo pipefail
cd "$(dirname "$0")"
REPO=$PWD

export DB_SERVER=${DB_SERVER:-127.0.0.1}
export DB_DATABASE=${DB_DATABASE:-almeria}
export DB_USERNAME=${DB_USERNAME:-almeria}
export DB_PASSWORD=${DB_PASSWORD:-almeria-local}
SIGNING_PASSWORD=${SIGNING_PASSWORD:-almeria-local}
PROJECT=${PROJECT:-$REPO/src/App.vbproj}
SITE=/var/www/almeria
FASTCGI=127.0.0.1:9000
LOG=/var/log/almeria-fastcgi.log

# 1. Packages
PKGS="mono-complete mono-fastcgi-server4 mariadb-server nginx ca-certificates-mono osslsigncode openssl curl"
MISSING=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || MISSING="$MISSING $p"; done
if [ -n "$MISSING" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $MISSING
fi

# 2. MariaDB
pgrep -x mariadbd >/dev/null || service mariadb start
for i in $(seq 30); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
mysql <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB_DATABASE\` CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$DB_USERNAME'@'localhost' IDENTIFIED BY '$DB_PASSWORD';
CREATE USER IF NOT EXISTS '$DB_USERNAME'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
ALTER USER '$DB_USERNAME'@'localhost' IDENTIFIED BY '$DB_PASSWORD';
ALTER USER '$DB_USERNAME'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
GRANT ALL PRIVILEGES ON \`$DB_DATABASE\`.* TO '$DB_USERNAME'@'localhost';
GRANT ALL PRIVILEGES ON \`$DB_DATABASE\`.* TO '$DB_USERNAME'@'127.0.0.1';
FLUSH PRIVILEGES;
SQL
# The schema creates only missing tables and the seed replaces its own rows, so both load every time.
mysql "$DB_DATABASE" < db/schema.sql
mysql "$DB_DATABASE" < db/seed.sql

# 3. Build and lay out the site
dotnet build "$PROJECT" -c Release
OUT=$(dirname "$PROJECT")/bin/Release
mkdir -p "$SITE/bin" /var/www/rulesets /var/www/signing
rm -rf "$SITE/bin"/*
cp "$OUT"/*.dll "$SITE/bin/"
[ -f "$OUT/App.dll.config" ] && cp "$OUT/App.dll.config" "$SITE/bin/"
cp "$(dirname "$PROJECT")/web.config" "$(dirname "$PROJECT")/index.html" "$SITE/"
# Response.WriteFile("./rulesets/...") maps against the site folder: point it at /var/www/rulesets too.
[ -L "$SITE/rulesets" ] || ln -s /var/www/rulesets "$SITE/rulesets"

# 4. Self-signed code-signing certificate (made once)
PFX=/var/www/signing/codesign.pfx
if [ ! -f "$PFX" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=AlmeRia Local Code Signing" \
    -addext "extendedKeyUsage=codeSigning" -addext "keyUsage=digitalSignature" \
    -keyout /var/www/signing/codesign.key -out /var/www/signing/codesign.crt
  openssl pkcs12 -export -inkey /var/www/signing/codesign.key -in /var/www/signing/codesign.crt \
    -out "$PFX" -passout "pass:$SIGNING_PASSWORD"
fi
T=$(mktemp -d)
echo 'Write-Output "test"' > "$T/t.ps1"
osslsigncode sign -pkcs12 "$PFX" -pass "$SIGNING_PASSWORD" -in "$T/t.ps1" -out "$T/t.ps1.signed" >/dev/null
cp "$T/t.ps1.signed" "$T/s.ps1"
osslsigncode verify -CAfile /var/www/signing/codesign.crt -in "$T/s.ps1" >/dev/null
echo "Code signing works"
rm -rf "$T"

bash "$REPO/stubs/start.sh"  # local stand-ins for the calling-guide service and the SMTP relay

# 5. FastCGI Mono server (working directory /var/www so ./rulesets is /var/www/rulesets)
if [ -f /run/almeria-fastcgi.pid ]; then
  kill "$(cat /run/almeria-fastcgi.pid)" 2>/dev/null || true
  sleep 2
fi
cd /var/www
MONO_IOMAP=all nohup fastcgi-mono-server4 --applications=/:$SITE --socket=tcp:$FASTCGI \
  --logfile=$LOG --loglevels=Standard >>$LOG 2>&1 &
echo $! > /run/almeria-fastcgi.pid
cd "$REPO"

# 6. nginx
rm -f /etc/nginx/sites-enabled/default
cat > /etc/nginx/conf.d/almeria.conf <<EOF
server {
    listen 127.0.0.1:8080;
    server_name _;
    # The entry form is the default document.
    location = / {
        root $SITE;
        try_files /index.html =404;
    }
    location /rulesets/ {
        alias /var/www/rulesets/;
    }
    location / {
        root $SITE;
        fastcgi_pass $FASTCGI;
        include fastcgi_params;
        fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        fastcgi_param PATH_INFO "";
        fastcgi_read_timeout 300;
    }
}
EOF
nginx -t
if pgrep -x nginx >/dev/null; then nginx -s reload; else nginx; fi

# 7. Wait for the first (compiling) request
URL=http://127.0.0.1:8080/
for i in $(seq 120); do
  if curl -fs "${URL}healthcheck/" >/dev/null 2>&1; then echo "Site is up: $URL"; exit 0; fi
  sleep 1
done
echo "Site did not answer at ${URL}healthcheck/ within 120 s; see $LOG" >&2
exit 1
