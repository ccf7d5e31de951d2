#!/usr/bin/env bash
# Starts one of the WebForms sites on 127.0.0.1 with what it needs: builds the part's .vbproj into
# <part>/bin, starts the SQL Server stand-in, stubs/Services and the mail receiver (host/start-deps.sh,
# in /tmp/cfdi-servicios) where their ports are free, then Debian's fastcgi-mono-server4 behind
# nginx-light, and waits until src/Start.aspx answers.
# Usage: host/start-site.sh <part folder> <http port> <fastcgi port>
# Work folders (Web.config's PathTemporal, Descarga, PathLogs) and the servers' pids go to
# /tmp/<part folder without its number>. Does nothing more when the http port already answers.
set -euo pipefail
cd "$(dirname "$0")/.."
parte=$1; port=$2; fcgi=$3
run=/tmp/${parte#*_}
mkdir -p "$run/temporal" "$run/descarga" "$run/logs" "$run/sitio/body" "$run/sitio/fcgi"
dotnet build -nologo -v q -clp:ErrorsOnly "$parte"/src/*.vbproj
# 005 reads the CCE catalogues from the site root (AppDomain.BaseDirectory + "\Catalogos\").
cp -r 005_CfdiEltavo/Catalogos "$parte/"
host/start-deps.sh /tmp/cfdi-servicios
(exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && exit 0
root=$(cd "$parte" && pwd)
cat > "$run/sitio/nginx.conf" <<CONF
daemon off;
pid $run/sitio/nginx.pid;
error_log $run/sitio/nginx.err;
events {}
http {
  access_log off;
  client_max_body_size 20m;
  client_body_temp_path $run/sitio/body;
  fastcgi_temp_path $run/sitio/fcgi;
  include /etc/nginx/mime.types;
  server {
    listen 127.0.0.1:$port;
    root $root;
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
# Web.config's relative paths (reports, schemas) are relative to the site root, the server's folder.
cd "$root"
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root"/ /socket=tcp:127.0.0.1:$fcgi > "$run/sitio/fastcgi.log" 2>&1 &
echo $! > "$run/sitio/fastcgi.pid"
nohup nginx -c "$run/sitio/nginx.conf" > "$run/sitio/nginx.log" 2>&1 &
# The first request compiles the page: wait until it answers 200.
for _ in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/src/Start.aspx" && exit 0
  sleep 1
done
echo "site $parte did not answer on port $port" >&2; exit 1
