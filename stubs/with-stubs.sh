#!/usr/bin/env bash
# Runs COMMAND… with the stand-ins up: builds and starts stubs/ (the SQL Server stand-in and the
# HTTPS proxy serving the Getir and Burdanbi replacements), waits until both listen, exports what
# the command needs, runs it, stops the stand-ins and returns the command's exit code.
#   UTILITY_DB        connection string of the SQL Server stand-in
#   HTTPS_PROXY       the proxy, so the library's HttpClients reach the replacements
#   SSL_CERT_FILE     the system's CA bundle plus the stand-ins' CA
#   UTILITY_STUB_LOG  one line per request the replacements served
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
sql_port=${STUB_SQL_PORT:-14330}
proxy_port=${STUB_PROXY_PORT:-18443}
work=$(mktemp -d)

# Restore every project first, while no proxy is set, so the command's own restore has nothing
# to fetch.
for p in "$root"/src/*.vbproj "$root"/tests/*.vbproj "$root"/example/*.vbproj; do
  [ -f "$p" ] && { dotnet restore "$p" >/dev/null || exit 1; }
done
dotnet build "$root/stubs/Stubs.vbproj" -o "$work/bin" >"$work/build.log" 2>&1 || { cat "$work/build.log"; exit 1; }

dotnet "$work/bin/Stubs.dll" "$root" "$sql_port" "$proxy_port" "$work" >"$work/stubs.out" 2>&1 &
pid=$!
trap 'kill $pid 2>/dev/null; wait $pid 2>/dev/null; rm -rf "$work"' EXIT

for _ in $(seq 1 100); do
  if (exec 3<>/dev/tcp/127.0.0.1/$sql_port) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/$proxy_port) 2>/dev/null; then
    break
  fi
  kill -0 $pid 2>/dev/null || { cat "$work/stubs.out"; exit 1; }
  sleep 0.2
done

bundle=${SSL_CERT_FILE:-/etc/ssl/certs/ca-certificates.crt}
{ [ -f "$bundle" ] && cat "$bundle"; cat "$work/ca.pem"; } >"$work/trust.pem"

export UTILITY_DB="Data Source=127.0.0.1,$sql_port;Initial Catalog=POS;User Id=pos;Password=pos;Encrypt=False"
export HTTPS_PROXY="http://127.0.0.1:$proxy_port"
export SSL_CERT_FILE="$work/trust.pem"
export UTILITY_STUB_LOG="$work/requests.log"
"$@"
rc=$?
exit $rc
