#!/usr/bin/env bash
# Starts (or stops) the stand-in hosts on this machine: PostgreSQL with the SQL Server stand-in
# in front of it on 127.0.0.1:14330, the loopback Kerberos realm, the hub stand-in on
# localhost:18080 and Debian's aiosmtpd as the mail server on localhost:12525 (it prints each mail
# into $run/smtp.log), and the DPAPI stand-in in a copy of Mono's config folder. The programs and tests take their environment from $run/env.
# Usage: stubs/hosts.sh start|stop
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${RALVEDOR_RUN:-/tmp/ralvedor-run}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)

wait_port() {
  for _ in $(seq 1 60); do
    (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
    sleep 0.5
  done
  echo "nothing answers on port $1" >&2
  return 1
}

stop() {
  for pidfile in "$run"/*.pid; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
    rm -f "$pidfile"
  done
  [ -d "$run/pg" ] && runuser -u postgres -- "$pgbin/pg_ctl" -D "$run/pg" -m fast stop >/dev/null 2>&1 || true
}

start() {
  stop
  rm -rf "$run" && mkdir -p "$run" && chmod 755 "$run"
  install -d -o postgres "$run/pg"
  runuser -u postgres -- "$pgbin/initdb" -D "$run/pg" -U postgres --auth=trust >"$run/initdb.log"
  runuser -u postgres -- "$pgbin/pg_ctl" -D "$run/pg" -l "$run/pg/postgres.log" -w \
    -o "-p 54330 -k $run/pg -c listen_addresses=127.0.0.1" start >/dev/null
  dotnet build "$here/SqlServerStandIn" -o "$run/sqlserver" >"$run/sqlserver-build.log"
  "$here/kerberos.sh" "$run" 14330
  nohup dotnet "$run/sqlserver/SqlServerStandIn.dll" >"$run/sqlserver.log" 2>&1 &
  echo $! >"$run/sqlserver.pid"
  dotnet build "$here/HubStandIn" -o "$run/hub-bin" >"$run/hub-build.log"
  (cd "$run"; nohup dotnet hub-bin/HubStandIn.dll >"$run/hub.log" 2>&1 & echo $! >"$run/hub.pid")
  nohup /usr/bin/python3 -u -m aiosmtpd -n -l localhost:12525 -c aiosmtpd.handlers.Debugging >"$run/smtp.log" 2>&1 &
  echo $! >"$run/smtp.pid"
  # The DPAPI stand-in, registered as DataProtectionConfigurationProvider in a copy of Mono's config.
  dotnet build "$here/DpapiStandIn" -o "$run/dpapi" >"$run/dpapi-build.log"
  mkdir -p "$run/monocfg" && cp -r /etc/mono "$run/monocfg/mono"
  sed -i 's|type="System.Configuration.DpapiProtectedConfigurationProvider, [^"]*"|type="DpapiStandIn.DataProtectionConfigurationProvider, DpapiStandIn"|' \
    "$run/monocfg/mono/4.5/machine.config"
  echo "export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$run/eventlog MONO_CFG_DIR=$run/monocfg MONO_PATH=$run/dpapi" >>"$run/env"
  wait_port 14330 && wait_port 18080 && wait_port 12525
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
