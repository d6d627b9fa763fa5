#!/usr/bin/env bash
# Stand-in for the Windows sign-in: a loopback Kerberos realm with the SQL Server stand-in's
# service principal, and a ticket for the user running the programs, so that connections with
# Integrated Security=SSPI reach the stand-in. Usage: stubs/kerberos.sh RUN_DIR SQL_PORT
set -euo pipefail
run=$1 port=$2 realm=RALVEDOR.TEST
mkdir -p "$run/krb5kdc"
cat >"$run/krb5.conf" <<CONF
[libdefaults]
    default_realm = $realm
    dns_lookup_kdc = false
    dns_lookup_realm = false
    dns_canonicalize_hostname = false
    rdns = false
[realms]
    $realm = {
        kdc = localhost:18888
    }
[domain_realm]
    localhost = $realm
CONF
cat >"$run/kdc.conf" <<CONF
[kdcdefaults]
    kdc_ports = 18888
    kdc_tcp_ports = 18888
[realms]
    $realm = {
        database_name = $run/krb5kdc/principal
        key_stash_file = $run/krb5kdc/stash
        acl_file = $run/krb5kdc/kadm5.acl
    }
CONF
export KRB5_CONFIG="$run/krb5.conf" KRB5_KDC_PROFILE="$run/kdc.conf" KRB5CCNAME="FILE:$run/krb5cc"
kdb5_util create -s -r "$realm" -P "$(head -c 12 /dev/urandom | base64)" >/dev/null 2>&1
password=$(head -c 12 /dev/urandom | base64)
kadmin.local -q "addprinc -randkey MSSQLSvc/localhost:$port" >/dev/null 2>&1
kadmin.local -q "addprinc -pw $password $(id -un)" >/dev/null 2>&1
krb5kdc -P "$run/krb5kdc.pid"
echo "$password" | kinit "$(id -un)" >/dev/null 2>&1
echo "export KRB5_CONFIG=$KRB5_CONFIG KRB5CCNAME=$KRB5CCNAME" >>"$run/env"
