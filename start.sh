#!/bin/sh
# Builds the site and serves it in the foreground: fastcgi-mono-server4 runs src/ as the ASP.NET
# application behind nginx on http://127.0.0.1:$PORT/ (default 8080). Ctrl-C stops both.
set -e
ROOT="$(cd "$(dirname "$0")" && pwd)"
PORT="${PORT:-8080}"
RUN="$(mktemp -d)"
dotnet build "$ROOT/src/App.vbproj" -nologo -v q
cat > "$RUN/nginx.conf" <<CONF
daemon off;
user root;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/body;
  fastcgi_temp_path $RUN/fastcgi;
  proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi;
  scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT;
    location / {
      root $ROOT/src;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$RUN/mono.sock;
    }
  }
}
CONF
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=unix /filename="$RUN/mono.sock" &
MONO_PID=$!
nginx -c "$RUN/nginx.conf" &
NGINX_PID=$!
trap 'kill $MONO_PID $NGINX_PID 2>/dev/null; rm -rf "$RUN"; exit 0' INT TERM
echo "Serving http://127.0.0.1:$PORT/ReportExportService.asmx"
wait
