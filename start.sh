#!/usr/bin/env bash
# Starts the application: builds it, then serves src/ through nginx in front of fastcgi-mono-server4.
# PORT (default 8080) is the HTTP port on 127.0.0.1. Ctrl-C (or TERM) stops everything it started.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
run=$(mktemp -d /tmp/syvevex.XXXXXX)
dotnet build "$here/src/SyveVex.vbproj" -nologo -v q >"$run/build.log" || { cat "$run/build.log"; exit 1; }

pids=()
stop() { trap - INT TERM EXIT; for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait; rm -rf "$run"; }
trap stop INT TERM EXIT

MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$here/src" /socket=unix:"$run/fcgi.sock" \
  /logfile="$run/fastcgi.log" /loglevels=Standard >"$run/mono.out" 2>&1 &
pids+=($!)

cat >"$run/nginx.conf" <<CONF
worker_processes 1;
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $run/body; fastcgi_temp_path $run/fcgi; proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi; scgi_temp_path $run/scgi;
  client_max_body_size 50m;
  server {
    listen 127.0.0.1:$port;
    root $here/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_read_timeout 600;
      fastcgi_pass unix:$run/fcgi.sock;
    }
  }
}
CONF
nginx -c "$run/nginx.conf" -g "user $(id -un);" &
pids+=($!)

echo "SyveVex is at http://127.0.0.1:$port/AnnoucePanel.aspx (Ctrl-C stops it)"
wait -n "${pids[@]}" || true
echo "a server stopped; see $run" >&2
