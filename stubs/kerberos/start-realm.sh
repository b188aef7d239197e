#!/usr/bin/env bash
# Stand-in for the Windows sign-in: a local Kerberos realm (FIM.TEST, from Debian's krb5-kdc) on a
# loopback port, with the FIM service account's principal, MSSQLSvc/localhost:<sql port> registered
# for the SQL Server stand-in, and a ticket for the service account (kinit).
# Source it: `. stubs/kerberos/start-realm.sh <folder> <sql port>`; it exports KRB5_CONFIG and KRB5CCNAME.
dir="$1/kerberos"
sqlport="$2"
kdcport=${KDC_PORT:-18888}
mkdir -p "$dir"
export KRB5_CONFIG="$dir/krb5.conf" KRB5_KDC_PROFILE="$dir/kdc.conf" KRB5CCNAME="FILE:$dir/ccache"
cat > "$KRB5_CONFIG" <<CONF
[libdefaults]
  default_realm = FIM.TEST
  dns_lookup_kdc = false
  dns_lookup_realm = false
  dns_canonicalize_hostname = false
  rdns = false
  udp_preference_limit = 1
[realms]
  FIM.TEST = {
    kdc = 127.0.0.1:$kdcport
  }
[domain_realm]
  localhost = FIM.TEST
CONF
cat > "$KRB5_KDC_PROFILE" <<CONF
[kdcdefaults]
  kdc_ports = $kdcport
  kdc_tcp_ports = $kdcport
[realms]
  FIM.TEST = {
    database_name = $dir/principal
    key_stash_file = $dir/stash
    acl_file = $dir/kadm5.acl
  }
CONF
if [ ! -e "$dir/principal" ]; then
  kdb5_util create -s -r FIM.TEST -P "$(head -c 24 /dev/urandom | base64)" >/dev/null
  kadmin.local -q "addprinc -randkey svc-fimservice" >/dev/null 2>&1
  kadmin.local -q "ktadd -k $dir/service.keytab svc-fimservice" >/dev/null
fi
kadmin.local -q "addprinc -randkey MSSQLSvc/localhost:$sqlport" >/dev/null 2>&1
if ! { [ -e "$dir/kdc.pid" ] && kill -0 "$(cat "$dir/kdc.pid")" 2>/dev/null; }; then
  krb5kdc -P "$dir/kdc.pid"
fi
kinit -k -t "$dir/service.keytab" svc-fimservice
