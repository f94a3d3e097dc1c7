#!/bin/sh
# Stand-in for the Windows domain controller: starts OpenLDAP's slapd on 127.0.0.1:3890
# from a fresh database in the folder given (default /tmp/ldapaddress-directory), loaded
# with users.ldif. It writes its pid to slapd.pid there.
set -e
here=$(cd "$(dirname "$0")" && pwd)
db=${1:-/tmp/ldapaddress-directory}
rm -rf "$db"
mkdir -p "$db"
{ cat "$here/slapd.conf"; echo "directory $db"; echo "pidfile $db/slapd.pid"; } > "$db/slapd.conf"
slapadd -f "$db/slapd.conf" -l "$here/users.ldif"
slapd -f "$db/slapd.conf" -h ldap://127.0.0.1:3890/
