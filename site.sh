#!/usr/bin/env bash
# Starts or stops the site on this machine: the SQL Server stand-in (with the database script),
# the directory (LDAP) stand-in, fastcgi-mono-server4 and nginx, all on 127.0.0.1.
#   ./site.sh start   builds what is needed, starts everything and prints the URL
#   ./site.sh stop    stops everything that start started
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
PORT=${SITE_PORT:-8080}
FCGI=${FCGI_PORT:-9000}
mkdir -p "$RUN"

wait_port() { # port name
  for _ in $(seq 1 120); do
    (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.5
  done
  echo "$2 did not start; see $RUN/$2.log" >&2; return 1
}

start_bg() { # name command...
  local name=$1; shift
  nohup "$@" > "$RUN/$name.log" 2>&1 &
  echo $! > "$RUN/$name.pid"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  for name in fastcgi ldap sqlserver; do
    if [ -f "$RUN/$name.pid" ]; then
      kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true
      rm -f "$RUN/$name.pid"
    fi
  done
  pkill -f "fastcgi-mono-server4.exe.*127.0.0.1:$FCGI" 2>/dev/null || true
  pkill -f "$ROOT/stubs/(SqlServer|LdapServer)/bin/" 2>/dev/null || true
}

start() {
  stop
  dotnet build "$ROOT/src/CalreDor.vbproj" -nologo -v q
  dotnet build "$ROOT/stubs/SqlServer" -c Release -nologo -v q
  dotnet build "$ROOT/stubs/LdapServer" -c Release -nologo -v q
  dotnet build "$ROOT/host/HostLauncher" -nologo -v q
  start_bg sqlserver dotnet "$ROOT/stubs/SqlServer/bin/Release/net10.0/SqlServerStandIn.dll" --script "$ROOT/src/Database/Security.sql"
  start_bg ldap dotnet "$ROOT/stubs/LdapServer/bin/Release/net10.0/LdapServer.dll"
  wait_port 14330 sqlserver
  wait_port 3890 ldap
  export VBC_EXE=${NUGET_PACKAGES:-$HOME/.nuget/packages}/microsoft.codedom.providers.dotnetcompilerplatform/3.11.1/tools/Roslyn472/vbc.exe
  export PATH=$ROOT/host:$PATH MONO_IOMAP=all
  mkdir -p /tmp/CalreDorLogs
  # Through host/HostLauncher (legacy unhandled-exception policy and a handler for exceptions on Mono's
  # LDAP reader threads); preemptive thread suspension, as with the default (hybrid) a Thread.Abort by
  # Mono's LDAP client of its reader thread while that thread ends can abort the runtime.
  export MONO_THREADS_SUSPEND=preemptive
  start_bg fastcgi mono "$ROOT/host/HostLauncher/bin/Debug/net48/HostLauncher.exe" /usr/lib/mono/4.5/fastcgi-mono-server4.exe /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI /loglevels=Standard /printlog=True
  wait_port "$FCGI" fastcgi
  sed -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" -e "s|@PORT@|$PORT|g" -e "s|@FCGI@|$FCGI|g" "$ROOT/host/nginx.conf" > "$RUN/nginx.conf"
  nginx -c "$RUN/nginx.conf"
  wait_port "$PORT" nginx
  echo "site: http://127.0.0.1:$PORT/index.aspx"
}

case "${1:-}" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
