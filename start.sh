#!/bin/bash
# Serves src/ on 127.0.0.1:PORT (default 8080): Mono's FastCGI server behind nginx, both in the foreground until stopped.
port=${1:-8080}
site=$(cd "$(dirname "$0")/src" && pwd)
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off; user root; pid $run/nginx.pid; error_log stderr;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / { include /etc/nginx/fastcgi.conf; fastcgi_param PATH_INFO ""; fastcgi_pass unix:$run/fastcgi.sock; }
  }
}
CONF
fastcgi-mono-server4 /applications=/:"$site" /socket=unix:"$run/fastcgi.sock" & fastcgi=$!
nginx -e stderr -c "$run/nginx.conf" & nginx=$!
trap 'kill $fastcgi $nginx; wait; rm -rf "$run"; exit' INT TERM
wait -n
kill -TERM $$
