#!/usr/bin/env bash
# Starts PostgreSQL 15 and creates the obbelia role and database from stubs/database.sql (the host's
# database stand-in).
set -e
here=$(cd "$(dirname "$0")" && pwd)
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -qtc \"select 1 from pg_roles where rolname='obbelia'\"" | grep -q 1 ||
  su postgres -c "psql -qc \"create role obbelia login password 'obbelia'\""
su postgres -c "psql -qtc \"select 1 from pg_database where datname='obbelia'\"" | grep -q 1 ||
  su postgres -c "createdb -O obbelia obbelia"
PGPASSWORD=obbelia psql -q -h localhost -U obbelia -d obbelia -f "$here/database.sql" >/dev/null

# The submission site stand-in's certificate: CN and subjectAltName localhost, put where Mono's
# HttpListener looks for the port's certificate, and trusted by Mono's clients.
port=${OBBELIA_SITE_PORT:-8443}
certs="$HOME/.config/.mono/httplistener"
mkdir -p "$certs"
# Mono may refuse a key with a private part shorter than its full width (its top byte zero), which openssl
# makes now and then: the private exponent as wide as the modulus, the other five half as wide.
full_width() {
  openssl rsa -inform PVK -in "$certs/$port.pvk" -traditional -outform DER 2>/dev/null | openssl asn1parse -inform DER |
    awk -F: '/INTEGER/ { w[++n] = length($NF) } END { if (n != 9 || w[4] != w[2]) exit 1; for (i = 5; i <= 9; i++) if (w[i] * 2 != w[2]) exit 1 }'
}
while [ ! -f "$certs/$port.cer" ] || ! full_width; do
  tmp=$(mktemp -d)
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost -addext subjectAltName=DNS:localhost \
    -keyout "$tmp/key.pem" -out "$tmp/cert.pem" 2>/dev/null
  openssl x509 -in "$tmp/cert.pem" -outform DER -out "$certs/$port.cer"
  openssl rsa -in "$tmp/key.pem" -outform PVK -pvk-none -out "$certs/$port.pvk" 2>/dev/null
  cp "$tmp/cert.pem" "$certs/$port.pem"
  rm -rf "$tmp"
done
# After a different localhost certificate, cert-sync removes from Mono's store the one it has just added
# (the store names both by subject): a second sync puts it back.
fingerprint() { openssl x509 -in "$1" -noout -fingerprint 2>/dev/null; }
store="$HOME/.config/.mono/new-certs/Trust/$(openssl x509 -in "$certs/$port.pem" -noout -subject_hash).0"
cert-sync --user "$certs/$port.pem" >/dev/null
[ "$(fingerprint "$store")" = "$(fingerprint "$certs/$port.pem")" ] || cert-sync --user "$certs/$port.pem" >/dev/null
