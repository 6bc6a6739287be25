#!/bin/bash
# Starts the service (nginx + fastcgi-mono-server4 serving src/) on 127.0.0.1:${PORT:-8080},
# together with the stand-ins from stubs/. `./start.sh stop` stops them all again.
# Logs and data go to run/.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN="$ROOT/run"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}

stop() {
  [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
  for p in "$RUN"/*.pid; do
    [ -f "$p" ] || continue
    kill "$(cat "$p")" 2>/dev/null || true
    rm -f "$p"
  done
}

# the stand-ins: SQL Server on 14330 (SQLite files in run/db), SMTP on 2525 and the OAuth2 token
# endpoints with Gmail's send API on 8089 (messages in run/mail)
start_stubs() {
  nohup dotnet "$ROOT/stubs/Servers/bin/Servers.dll" tds=14330 data="$RUN/db" schema="$ROOT/src/App_Data" \
    smtp=2525 http=8089 mail="$RUN/mail" >> "$RUN/servers.log" 2>&1 &
  echo $! > "$RUN/servers.pid"
  for i in $(seq 1 30); do (echo > /dev/tcp/127.0.0.1/14330 && echo > /dev/tcp/127.0.0.1/8089) 2>/dev/null && break; sleep 0.5; done
}

if [ "$1" = "stop" ]; then stop; exit 0; fi
# `./start.sh stubs` (re)starts only the stand-ins
if [ "$1" = "stubs" ]; then start_stubs; exit 0; fi
stop
mkdir -p "$RUN"
[ -f "$ROOT/src/bin/FentaNex.dll" ] || dotnet build "$ROOT/src/FentaNex.vbproj" -nologo -v q
[ -f "$ROOT/stubs/Servers/bin/Servers.dll" ] || dotnet build "$ROOT/stubs/Servers/Servers.vbproj" -nologo -v q

start_stubs

cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/nginx-body;
  fastcgi_temp_path $RUN/nginx-fastcgi;
  proxy_temp_path $RUN/nginx-proxy;
  uwsgi_temp_path $RUN/nginx-uwsgi;
  scgi_temp_path $RUN/nginx-scgi;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF

cd "$ROOT/src"
export MONO_IOMAP=all
nohup fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT /loglevels=Standard > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf"

# wait until the service answers (the first request also warms it up)
for i in $(seq 1 60); do
  case $(curl -s -o /dev/null -w '%{http_code}' "http://127.0.0.1:$PORT/SMS/Test") in 000|502) sleep 1;; *) break;; esac
done
echo "Service on http://127.0.0.1:$PORT/ (stop: ./start.sh stop)"
