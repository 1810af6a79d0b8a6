#!/usr/bin/env bash
# Stand-in for the Active Directory domain controller that the directory look-ups query:
# Debian's slapd (apt-get install slapd ldap-utils) serving dc=example,dc=com on 127.0.0.1
# with a few users that have mail addresses. Point "Directory Server Name" in
# ServerSettings.xml at 127.0.0.1. Usage: setup-slapd.sh [data folder] (default /tmp/spfr-slapd)
set -euo pipefail
DIR="${1:-/tmp/spfr-slapd}"
PORT="${SPFR_LDAP_PORT:-389}"
if [ -f "$DIR/slapd.pid" ] && kill -0 "$(cat "$DIR/slapd.pid")" 2>/dev/null; then exit 0; fi
rm -rf "$DIR"; mkdir -p "$DIR/data"
cat > "$DIR/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $DIR/slapd.pid
database mdb
suffix "dc=example,dc=com"
rootdn "cn=admin,dc=example,dc=com"
directory $DIR/data
access to * by * read
CONF
user() { printf 'dn: uid=%s,ou=People,dc=example,dc=com\nobjectClass: inetOrgPerson\nuid: %s\ncn: %s\nsn: %s\ndisplayName: %s\nmail: %s\n\n' "$1" "$1" "$2" "${2##* }" "$2" "$1@example.com"; }
{
  printf 'dn: dc=example,dc=com\nobjectClass: dcObject\nobjectClass: organization\ndc: example\no: Example\n\n'
  printf 'dn: ou=People,dc=example,dc=com\nobjectClass: organizationalUnit\nou: People\n\n'
  user alice "Alice Admin"; user bob "Bob Builder"; user carol "Carol Clerk"
} > "$DIR/users.ldif"
slapadd -f "$DIR/slapd.conf" -l "$DIR/users.ldif"
slapd -f "$DIR/slapd.conf" -h "ldap://127.0.0.1:$PORT/"
for i in $(seq 50); do ldapsearch -x -H "ldap://127.0.0.1:$PORT" -b dc=example,dc=com -LLL "(uid=alice)" dn >/dev/null 2>&1 && exit 0; sleep 0.1; done
echo "slapd did not start" >&2; exit 1
