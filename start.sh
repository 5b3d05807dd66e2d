#!/usr/bin/env bash
# Builds the library into SITE/bin and serves SITE with fastcgi-mono-server4 behind nginx on 127.0.0.1:PORT.
# Usage: ./start.sh [PORT] [SITE]   (defaults: 8080, example/). Both servers end when this script ends.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
port=${1:-8080}
site=$(cd "${2:-$root/example}" && pwd)
dotnet build "$root/src/LorleroWebControls.vbproj" -nologo -v q -o "$site/bin"
tmp=$(mktemp -d)
cat > "$tmp/nginx.conf" <<CONF
daemon off;
user root;
pid $tmp/nginx.pid;
error_log $tmp/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $tmp/body;
  fastcgi_temp_path $tmp/fastcgi;
  proxy_temp_path $tmp/proxy;
  uwsgi_temp_path $tmp/uwsgi;
  scgi_temp_path $tmp/scgi;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$tmp/mono.sock;
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$site"/ /socket=unix /filename="$tmp/mono.sock" &
mono=$!
nginx -c "$tmp/nginx.conf" &
web=$!
trap 'kill $mono $web 2>/dev/null; wait; rm -rf "$tmp"' EXIT
trap 'exit 0' INT TERM
echo "serving $site at http://127.0.0.1:$port/photos/"
wait
