#!/bin/sh
# Stand-in for SQL Server: a throwaway MIT Kerberos realm on loopback, so that SqlClient logins with
# "integrated security=SSPI" get a ticket for the stand-in (MSSQLSvc/<host>:<port>).
# Usage: eval "$(sh krb5-realm.sh DIR [SQL_PORT] [KDC_PORT])"   (needs krb5-kdc, krb5-user)
# Prints the exports KRB5_CONFIG, KRB5_KDC_PROFILE, KRB5CCNAME; stop with: kill "$(cat DIR/kdc.pid)"
set -e
D=$(realpath -m "${1:?folder}"); SQLPORT=${2:-1433}; KDCPORT=${3:-18888}; R=SQLSTANDIN.TEST
mkdir -p "$D"
cat > "$D/krb5.conf" <<EOF
[libdefaults]
 default_realm = $R
 dns_lookup_realm = false
 dns_lookup_kdc = false
 dns_canonicalize_hostname = false
 rdns = false
 forwardable = true
[realms]
 $R = {
  kdc = 127.0.0.1:$KDCPORT
 }
[domain_realm]
 localhost = $R
 $(hostname) = $R
EOF
cat > "$D/kdc.conf" <<EOF
[kdcdefaults]
 kdc_listen = 127.0.0.1:$KDCPORT
 kdc_tcp_listen = 127.0.0.1:$KDCPORT
[realms]
 $R = {
  database_name = $D/principal
  key_stash_file = $D/stash
  acl_file = $D/kadm5.acl
 }
[logging]
 kdc = FILE:$D/kdc.log
EOF
export KRB5_CONFIG="$D/krb5.conf" KRB5_KDC_PROFILE="$D/kdc.conf" KRB5CCNAME="FILE:$D/ccache"
if [ ! -e "$D/principal" ]; then
  # krb5-kdc has no kadmin.local: the principals are added by editing a dump. The services get copies of
  # the random krbtgt keys; the client is K/M, whose key comes from the master password.
  kdb5_util create -s -r $R -P throwaway-master >/dev/null
  kdb5_util dump "$D/dump"
  awk -F '\t' -v OFS='\t' -v r=$R -v spns="localhost:$SQLPORT localhost $(hostname):$SQLPORT $(hostname)" '
    $7 == "K/M@" r { $8 = 8388608 }
    { print }
    $7 == "krbtgt/" r "@" r { n = split(spns, a, " "); for (i = 1; i <= n; i++) { $7 = "MSSQLSvc/" a[i] "@" r; $3 = length($7); print } }
  ' "$D/dump" > "$D/dump.new"
  kdb5_util load "$D/dump.new" && rm -f "$D"/dump*
fi
[ -e "$D/kdc.pid" ] && kill "$(cat "$D/kdc.pid")" 2>/dev/null || true
krb5kdc -P "$D/kdc.pid"
echo throwaway-master | kinit K/M >/dev/null
echo "export KRB5_CONFIG='$KRB5_CONFIG' KRB5_KDC_PROFILE='$KRB5_KDC_PROFILE' KRB5CCNAME='$KRB5CCNAME'"
