#!/bin/bash
# Stand-in for the Active Directory domain controller (LDAP) that the Seer base library binds to: OpenLDAP's slapd run as a
# plain process from a temp dir on 127.0.0.1:<port> with the AD-shaped schema ad.schema, suffix <base>, admin cn=admin,<base>
# (password <adminpw>), loaded with the caller's LDIF. Prints slapd's pid; stop it with kill <pid>, or give the pid of a
# process whose end stops it.
# Usage: start.sh <port> <base, e.g. DC=example,DC=com> <adminpw> <ldif file> [owner pid]
set -e
port=$1 base=$2 pw=$3 ldif=$4 owner=$5
here=$(cd "$(dirname "$0")" && pwd)
dir=$(mktemp -d /tmp/ad-standin.XXXXXX)
mkdir -p "$dir/db"
cat > "$dir/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include $here/ad.schema
modulepath /usr/lib/ldap
moduleload back_mdb
pidfile $dir/slapd.pid
access to attrs=userPassword by anonymous auth by * none
access to * by * read
database mdb
maxsize 10485760
suffix "$base"
rootdn "cn=admin,$base"
rootpw $pw
directory $dir/db
index objectSid,sAMAccountName eq
CONF
slapadd -f "$dir/slapd.conf" -l "$ldif" >/dev/null 2>&1 || { slapadd -f "$dir/slapd.conf" -l "$ldif"; exit 1; }
# The port may still be held by a slapd whose owner has just ended (it is stopped up to a second later).
for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null || break; sleep 0.1; done
slapd -f "$dir/slapd.conf" -h "ldap://127.0.0.1:$port/" -u "$(id -un)"
for i in $(seq 50); do [ -s "$dir/slapd.pid" ] && ldapsearch -x -H "ldap://127.0.0.1:$port" -b "$base" -s base >/dev/null 2>&1 && break; sleep 0.1; done
pid=$(cat "$dir/slapd.pid")
[ -n "$owner" ] && setsid bash -c "while kill -0 $owner 2>/dev/null; do sleep 1; done; kill $pid" </dev/null >/dev/null 2>&1 &
echo "$pid"
