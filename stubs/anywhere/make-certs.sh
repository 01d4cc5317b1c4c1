#!/bin/sh
# Stand-in for NorleTra Anywhere: makes, in DIR, a local certificate authority (ca.pem, once) and
# a server certificate signed by it (server.pem, server.key) for 127.0.0.1, localhost and the
# station-key host appmanager.example, then has Mono trust the authority for this user
# (cert-sync --user, which keeps only the list it is given: the list is this user's other trusted
# certificates plus this authority, in place of any earlier one of the stand-in).
# Nothing here is committed; start.sh calls it when its certificate folder has no server.pem.
# Usage: make-certs.sh DIR
set -e
DIR=${1:?folder}
CN="NorleTra Anywhere stand-in local CA"   # each one made gets its time after this name
mkdir -p "$DIR"
cd "$DIR"
if [ ! -f ca.pem ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -sha256 -days 3650 -keyout ca.key -out ca.pem \
        -subj "/CN=$CN $(date -u +%Y%m%d%H%M%S)" 2>/dev/null
fi
openssl req -newkey rsa:2048 -nodes -sha256 -keyout server.key -out server.csr \
    -subj "/CN=127.0.0.1" 2>/dev/null
# Mono's HttpClient matches an address in the URL against the DNS names, so 127.0.0.1 is one.
printf 'subjectAltName=IP:127.0.0.1,DNS:127.0.0.1,DNS:localhost,DNS:appmanager.example\nextendedKeyUsage=serverAuth\n' > server.ext
openssl x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -days 825 -sha256 \
    -extfile server.ext -out server.pem 2>/dev/null
rm -f server.csr server.ext
: > trusted.pem
for cer in "$HOME/.config/.mono/certs/Trust/"*.cer; do
    [ -f "$cer" ] || continue
    openssl x509 -inform DER -in "$cer" -noout -subject | grep -q "$CN" && continue
    openssl x509 -inform DER -in "$cer" >> trusted.pem
done
cat ca.pem >> trusted.pem
# cert-sync drops what is not in the list only on a run that adds nothing, hence twice.
cert-sync --quiet --user trusted.pem
cert-sync --quiet --user trusted.pem
rm -f trusted.pem
