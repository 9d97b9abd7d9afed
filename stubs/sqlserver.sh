#!/bin/bash
# Starts the SQL Server stand-in (stubs/SqlServer) on this machine, once, and then runs the command given with
# the environment that Trusted_Connection needs under Mono: a local Kerberos realm (Debian's krb5-kdc on
# 127.0.0.1:60088) with the principals MSSQLSvc/localhost:1433 and MSSQLSvc/localhost, and the user's ticket
# from kinit. Its state (realm, ticket, databases, logs) lives in $DBPACK_STATE, /tmp/dbpack-sql by default.
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
state=${DBPACK_STATE:-/tmp/dbpack-sql}
export KRB5_CONFIG=$state/krb5.conf KRB5_KDC_PROFILE=$state/kdc.conf KRB5CCNAME=FILE:$state/ccache
mkdir -p "$state"
if [ ! -f "$state/user.keytab" ]; then
  printf '[libdefaults]\n default_realm = DBPACK.TEST\n dns_canonicalize_hostname = false\n rdns = false\n[realms]\n DBPACK.TEST = {\n  kdc = 127.0.0.1:60088\n }\n' > "$KRB5_CONFIG"
  printf '[kdcdefaults]\n kdc_listen = 127.0.0.1:60088\n kdc_tcp_listen = 127.0.0.1:60088\n[realms]\n DBPACK.TEST = {\n  database_name = %s/principal\n  key_stash_file = %s/stash\n }\n' "$state" "$state" > "$KRB5_KDC_PROFILE"
  kdb5_util create -s -r DBPACK.TEST -P "$(head -c 12 /dev/urandom | base64)" > /dev/null
  for principal in setup MSSQLSvc/localhost:1433 MSSQLSvc/localhost; do
    kadmin.local -q "addprinc -randkey $principal" > /dev/null
  done
  kadmin.local -q "ktadd -k $state/user.keytab setup" > /dev/null
fi
if ! { [ -f "$state/kdc.pid" ] && kill -0 "$(cat "$state/kdc.pid")" 2> /dev/null; }; then
  krb5kdc -P "$state/kdc.pid"
fi
kinit -k -t "$state/user.keytab" setup
if ! (exec 3<> /dev/tcp/127.0.0.1/1433) 2> /dev/null; then
  nohup mono "$stubs/SqlServer/bin/Release/net48/SqlServerStandIn.exe" "$state/data" > "$state/sqlserver.log" 2>&1 &
  for i in $(seq 50); do (exec 3<> /dev/tcp/127.0.0.1/1433) 2> /dev/null && break; sleep 0.2; done
fi
exec "$@"
