#!/bin/sh
# Stand-in for Active Directory: starts Debian's OpenLDAP slapd (not the system service) on
# 127.0.0.1:PORT with its files in DIR, loaded afresh from seed.ldif, and returns once it answers.
# Usage: start.sh PORT DIR      Stop it with stop.sh DIR.
# DordeVo then reaches it with the domain "127.0.0.1:PORT/dc=example,dc=com".
set -e
PORT=${1:?port}
DIR=${2:?folder}
HERE=$(cd "$(dirname "$0")" && pwd)
PATH=$PATH:/usr/sbin
mkdir -p "$DIR"
DIR=$(cd "$DIR" && pwd)
rm -rf "$DIR/db" && mkdir "$DIR/db"
sed -e "s|@HERE@|$HERE|g" -e "s|@DIR@|$DIR|g" "$HERE/slapd.conf" > "$DIR/slapd.conf"
slapadd -q -f "$DIR/slapd.conf" -l "$HERE/seed.ldif"
slapd -f "$DIR/slapd.conf" -h "ldap://127.0.0.1:$PORT/"
for i in $(seq 50); do
    if ldapsearch -x -H "ldap://127.0.0.1:$PORT" -D cn=admin,dc=example,dc=com -w adminpw \
        -b dc=example,dc=com -s base dn >/dev/null 2>&1; then
        exit 0
    fi
    sleep 0.2
done
echo "slapd did not answer on 127.0.0.1:$PORT" >&2
exit 1
