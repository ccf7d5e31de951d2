#!/usr/bin/env bash
# Starts one ASP.NET WebForms site on 127.0.0.1: Debian's fastcgi-mono-server4 behind nginx-light.
# Usage: host/start-site.sh <site root> <http port> <fastcgi port> <run folder> [page to wait for]
# Does nothing when the http port already answers.
# Both servers go to the background; their pids are written to <run folder>/*.pid.
set -euo pipefail
root=$(cd "$1" && pwd); port=$2; fcgi=$3; run=$(mkdir -p "$4" && cd "$4" && pwd); page=${5:-}
(exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && exit 0
mkdir -p "$run/body" "$run/fcgi"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.err;
events {}
http {
  access_log off;
  client_max_body_size 20m;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fcgi;
  include /etc/nginx/mime.types;
  server {
    listen 127.0.0.1:$port;
    root $root;
    index Start.aspx;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_read_timeout 300;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root"/ /socket=tcp:127.0.0.1:$fcgi > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nohup nginx -c "$run/nginx.conf" > "$run/nginx.log" 2>&1 &
# The first request compiles the page: wait until it answers 200.
for _ in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/$page" && exit 0
  sleep 1
done
echo "site on port $port did not answer" >&2; exit 1
