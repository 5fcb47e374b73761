#!/usr/bin/env bash
# Starts the web client on 127.0.0.1: nginx-light in front of mono-fastcgi-server4.
#   ./start.sh         start (PORT, default 8080), copying the sample store on first run
#   ./start.sh stop    stop both
# RUN_DIR (default .run) holds the generated configuration, logs and process ids.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN_DIR=${RUN_DIR:-$ROOT/.run}
PORT=${PORT:-8080}

stop() {
  for name in nginx fastcgi; do
    if [ -f "$RUN_DIR/$name.pid" ]; then
      kill "$(cat "$RUN_DIR/$name.pid")" 2>/dev/null || true
      rm -f "$RUN_DIR/$name.pid"
    fi
  done
}

if [ "${1:-}" = "stop" ]; then stop; exit 0; fi

stop
mkdir -p "$RUN_DIR/tmp"
dotnet build src/CylaTiaClientsWebMail.vbproj -nologo -v q
if [ ! -d src/App_Data/Store ]; then
  mkdir -p src/App_Data
  cp -r stubs/store src/App_Data/Store
fi

FCGI_PORT=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1",0)); print(s.getsockname()[1])')
cat > "$RUN_DIR/nginx.conf" <<CONF
worker_processes 1;
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $RUN_DIR/nginx-access.log;
  client_body_temp_path $RUN_DIR/tmp/body;
  fastcgi_temp_path $RUN_DIR/tmp/fastcgi;
  proxy_temp_path $RUN_DIR/tmp/proxy;
  uwsgi_temp_path $RUN_DIR/tmp/uwsgi;
  scgi_temp_path $RUN_DIR/tmp/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF

MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
  > "$RUN_DIR/fastcgi.log" 2>&1 &
echo $! > "$RUN_DIR/fastcgi.pid"
nginx -c "$RUN_DIR/nginx.conf"

URL="http://127.0.0.1:$PORT/Mondo/lang/sys/login.aspx"
for _ in $(seq 1 120); do
  if curl -s -o /dev/null -w '%{http_code}' "$URL" | grep -q 200; then break; fi
  sleep 1
done
echo "Web mail: $URL"
echo "Sample login: alice@example.com / Wonderland1 (or bob@example.com / Builder22)"
