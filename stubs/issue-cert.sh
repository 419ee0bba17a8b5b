#!/bin/bash
# Stand-in for the company's certificate authority, which can't be had here: issues with openssl a
# CA (default "calvario-adcs-ca") and a user certificate for the current user (subject
# E=<user>@calvario.no, CN=<user>, with the OID 1.3.6.1.4.1.311.25.2), valid for DAYS days, and
# puts them into Mono's CurrentUser stores: the user certificate in My, the CA in Trust (root), with
# every CA issued before kept trusted.
# Usage: stubs/issue-cert.sh DAYS [CA-NAME]
set -e
days=${1:?days}; ca=${2:-calvario-adcs-ca}; user=$(id -un)
dir=$(mktemp -d); cd "$dir"
cadir="$HOME/.config/aovpn-ca/$ca"; mkdir -p "$cadir"
if [ ! -f "$cadir/ca.key" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -keyout "$cadir/ca.key" -out "$cadir/ca.pem" -days 3650 \
    -subj "/DC=local/DC=calvario/CN=$ca" -addext basicConstraints=critical,CA:TRUE 2>/dev/null
fi
openssl req -newkey rsa:2048 -nodes -keyout user.key -out user.csr -subj "/CN=$user/emailAddress=$user@calvario.no" 2>/dev/null
printf '1.3.6.1.4.1.311.25.2=ASN1:UTF8String:S-1-5-21-1\n' > ext.cnf
openssl x509 -req -in user.csr -CA "$cadir/ca.pem" -CAkey "$cadir/ca.key" -CAcreateserial -days "$days" \
  -extfile ext.cnf -out user.pem 2>/dev/null
openssl x509 -in user.pem -outform DER -out user.cer
openssl x509 -in "$cadir/ca.pem" -outform DER -out ca.cer
certmgr -add -c My user.cer >/dev/null
certmgr -add -c Trust ca.cer >/dev/null
cat "$HOME"/.config/aovpn-ca/*/ca.pem > cas.pem   # cert-sync keeps only the bundle it is given: every CA issued here
cert-sync --user cas.pem >/dev/null
openssl x509 -in user.pem -noout -fingerprint -sha1 | sed 's/.*=//; s/://g'
rm -rf "$dir"
