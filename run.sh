#!/usr/bin/env bash
# DataCompass: build, start and stop the web host (nginx in front, fastcgi-mono-server4 behind),
# and run the tests.  Usage: bash run.sh build|start|stop|test
# DC_PORT (default 8080) is the port on 127.0.0.1.
set -eu
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
WEB=$ROOT/DataCompass/src
RUN=$ROOT/.run
PORT=${DC_PORT:-8080}
export MONO_IOMAP=all
export DC_OLAP_ROOT=${DC_OLAP_ROOT:-$ROOT/stubs/olap}
export PATH=$ROOT/stubs:$PATH

build() {
  dotnet build "$ROOT/DataCompass.slnx" -nologo -v q
}

database() {
  # The program's database is made from its schema when it is missing.
  if [ -f "$WEB/App_Data/MDC.sql" ] && [ ! -f "$WEB/App_Data/MDC.db" ]; then
    sqlite3 "$WEB/App_Data/MDC.db" < "$WEB/App_Data/MDC.sql"
  fi
}

start() {
  stop >/dev/null 2>&1 || true
  mkdir -p "$RUN/tmp" "$WEB/users/xls"   # the program's export folder, which it expects to exist
  database
  cat > "$RUN/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 128; }
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_max_body_size 50m;
  client_body_temp_path $RUN/tmp/body;
  fastcgi_temp_path $RUN/tmp/fastcgi;
  proxy_temp_path $RUN/tmp/proxy;
  uwsgi_temp_path $RUN/tmp/uwsgi;
  scgi_temp_path $RUN/tmp/scgi;
  fastcgi_read_timeout 300;
  server {
    listen 127.0.0.1:$PORT;
    root $WEB;
    index Default.aspx;
    location ~ ^/licensing/(.*)$ { alias $ROOT/stubs/licensing/\$1; include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$request_filename; fastcgi_param PATH_INFO ""; fastcgi_pass unix:$RUN/fcgi.sock; }
    location ~ (\.aspx|\.ashx|\.asmx|\.axd|/)$ { include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO ""; fastcgi_pass unix:$RUN/fcgi.sock; }
  }
}
CONF
  setsid -f sh -c 'echo $$ > "$0/mono.pid"; cd "$1" && exec fastcgi-mono-server4 /applications=/:"$1",/licensing:"$2" /socket=unix:"$0/fcgi.sock"' \
    "$RUN" "$WEB" "$ROOT/stubs/licensing" < /dev/null > "$RUN/mono.log" 2>&1
  for i in $(seq 1 50); do [ -S "$RUN/fcgi.sock" ] && break; sleep 0.2; done
  nginx -c "$RUN/nginx.conf" </dev/null >/dev/null 2>&1
  echo "DataCompass: http://127.0.0.1:$PORT/Default.aspx"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  [ -f "$RUN/mono.pid" ] && kill "$(cat "$RUN/mono.pid")" 2>/dev/null || true
  rm -f "$RUN/mono.pid" "$RUN/nginx.pid" "$RUN/fcgi.sock"
}

tests() {
  build
  start
  trap stop EXIT
  export DC_URL=http://127.0.0.1:$PORT/
  local packages; packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
  mono "$packages/xunit.runner.console/2.9.3/tools/net481/xunit.console.exe" "$ROOT/tests/bin/Tests.dll" -noshadow -noappdomain
}

case "${1:-}" in
  build) build ;;
  start) build; start ;;
  stop) stop ;;
  test) tests ;;
  *) echo "usage: bash run.sh build|start|stop|test"; exit 2 ;;
esac
