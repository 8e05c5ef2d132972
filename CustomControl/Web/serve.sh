#!/usr/bin/env bash
# Serves the example site on http://127.0.0.1:8091/ (Mono's fastcgi-mono-server4 behind nginx).
# Build first (dotnet build CustomControl.sln puts CustomControl.Web.dll in site/bin), then:
#   ./serve.sh start      ./serve.sh stop
set -eu
cd "$(dirname "$0")"; R=$PWD/run; mkdir -p "$R"
case "${1:-}" in
start)
  [ -f site/bin/CustomControl.Web.dll ] || { echo "site/bin/CustomControl.Web.dll missing: build first" >&2; exit 1; }
  fastcgi-mono-server4 --applications=/:$PWD/site --socket=tcp:127.0.0.1:9091 > "$R/fcgi.log" 2>&1 &
  echo $! > "$R/fcgi.pid"
  sed "s#@R@#$R#g; s#@SITE@#$PWD/site#g" nginx.conf.in > "$R/nginx.conf"
  nginx -c "$R/nginx.conf" > "$R/nginx.out" 2>&1 &
  echo $! > "$R/nginx.pid"
  for i in $(seq 1 100); do curl -sf -o /dev/null http://127.0.0.1:8091/Default.aspx && exit 0; sleep 0.2; done
  echo "site did not answer; see $R" >&2; exit 1 ;;
stop)
  kill "$(cat "$R/nginx.pid")" "$(cat "$R/fcgi.pid")" 2>/dev/null || true ;;
*)
  echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
