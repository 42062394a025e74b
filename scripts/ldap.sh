#!/usr/bin/env bash
# Starts the LDAP stand-in for the directory sync: its own slapd on 127.0.0.1:3890 with config and
# database under /var/tmp/elrorix/ldap, suffix dc=elrorix,dc=test, the core/cosine/inetorgperson schemas plus
# ElroRix/ldap/ad.schema, loaded with ElroRix/ldap/people.ldif. Every run stops the slapd of a previous
# run, wipes its database and loads the LDIF anew, so tests start from a known state. Waits until slapd answers.
#
# hm_AuthLDAP values for this directory (Mono's DirectoryEntry takes the port from the LDAP path only, i.e. from
# Server, and makes a simple bind with LDAPUser, so that must be a DN; user@domain or DOMAIN\user give
# "(34) Invalid DN Syntax"):
#   Server '127.0.0.1:3890', BaseDN 'ou=people,dc=elrorix,dc=test', Domain 'elrorix.test',
#   LDAPUser 'cn=admin,dc=elrorix,dc=test', LDAPPassword base64('elrorix-ldap') = 'ZWxyb3JpeC1sZGFw',
#   Port '3890', Filter '', LDAPType 1 (AD filter) or 0 (uid filter).
#   Two rows in one table must differ in Server, BaseDN or Filter (getLDAPServers keys on Server+BaseDN+Filter).
# Override the port with LDAP_PORT=... (e.g. 389) if wanted.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
dir=/var/tmp/elrorix/ldap
port=${LDAP_PORT:-3890}
url="ldap://127.0.0.1:$port"
suffix="dc=elrorix,dc=test"
admin="cn=admin,$suffix"
password=elrorix-ldap

# slapd and ldap-utils (scripts/install.sh installs them too); no debconf questions, no system config used
if ! command -v slapd >/dev/null || ! command -v slapadd >/dev/null || ! command -v ldapsearch >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y slapd ldap-utils
fi
PATH=$PATH:/usr/sbin

# Stop the slapd of an earlier run: only ours, by its process id, found by its command line naming our config
ours() {
  for p in /proc/[0-9]*; do
    { tr '\0' ' ' <"$p/cmdline"; } 2>/dev/null | grep -q "^slapd -f $dir/slapd.conf " && echo "${p#/proc/}"
  done
  return 0
}
for pid in $(ours); do kill "$pid" 2>/dev/null || true; done
for i in $(seq 100); do [ -z "$(ours)" ] && break; sleep 0.1; done
for pid in $(ours); do kill -9 "$pid" 2>/dev/null || true; done
rc=0; ldapsearch -x -H "$url" -s base -b "" >/dev/null 2>&1 || rc=$?
if [ "$rc" != 255 ]; then
  echo "ldap.sh: something else already answers on $url" >&2
  exit 1
fi

# Fresh config and database
rm -rf "$dir"
mkdir -p "$dir/db" "$dir/schema"
# AD has streetAddress as an attribute of its own (ad.schema); OpenLDAP's core.schema makes it a second name of
# 'street', which slapd returns as 'street' only. Copies without that alias (cosine's classes then say 'street').
sed "s/NAME ( 'street' 'streetAddress' )/NAME 'street'/" /etc/ldap/schema/core.schema >"$dir/schema/core.schema"
sed 's/\bstreetAddress\b/street/' /etc/ldap/schema/cosine.schema >"$dir/schema/cosine.schema"
if grep -q streetAddress "$dir/schema/core.schema" "$dir/schema/cosine.schema"; then
  echo "ldap.sh: could not take streetAddress out of core/cosine.schema" >&2
  exit 1
fi
cat >"$dir/slapd.conf" <<EOF
include $dir/schema/core.schema
include $dir/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/ElroRix/ldap/ad.schema
pidfile $dir/slapd.pid
argsfile $dir/slapd.args
modulepath /usr/lib/ldap
moduleload back_mdb
loglevel stats
sizelimit 1000

database mdb
maxsize 10485760
suffix "$suffix"
rootdn "$admin"
rootpw $(slappasswd -s "$password")
directory $dir/db
index objectClass eq
index uid,cn,sn,mail,sAMAccountName,userPrincipalName eq

access to attrs=userPassword by self write by anonymous auth by * none
access to * by users read by anonymous auth by * none
EOF
slaptest -Q -u -f "$dir/slapd.conf"
slapadd -q -f "$dir/slapd.conf" -l "$here/ElroRix/ldap/people.ldif"

# Start in the background, in a session of its own (slapd -d stays in the foreground and logs to $dir/slapd.log)
setsid slapd -f "$dir/slapd.conf" -h "$url/" -d 256 </dev/null >"$dir/slapd.log" 2>&1 &
for i in $(seq 100); do
  ldapsearch -x -H "$url" -D "$admin" -w "$password" -b "$suffix" -s base dn >/dev/null 2>&1 && break
  sleep 0.2
done
if ! ldapsearch -x -H "$url" -D "$admin" -w "$password" -b "$suffix" -s base dn >/dev/null 2>&1; then
  echo "ldap.sh: slapd does not answer on $url, see $dir/slapd.log" >&2
  exit 1
fi
n=$(ldapsearch -x -LLL -H "$url" -D "$admin" -w "$password" -b "ou=people,$suffix" "(mail=*)" dn | grep -c '^dn:')
echo "ldap.sh: slapd on $url, $n people with mail under ou=people,$suffix (bind $admin)"
