#!/usr/bin/env bash
# Starts the application: builds it, starts the SQL Server and services stand-ins, then serves src/ at /SyveVex/ through nginx in front of
# fastcgi-mono-server4. PORT (default 8080) is the HTTP port on 127.0.0.1, DBPORT (default 14330) the database's;
# DB is the database file (default /tmp/SyveVex/SyveVex.db; a new one gets stubs/SqlServer/Seed.sql, or SEED=file, or none with SEED=none).
# Ctrl-C (or TERM) stops everything it started.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
dbport=${DBPORT:-14330}
db=${DB:-/tmp/SyveVex/SyveVex.db}
seed=${SEED:-$here/stubs/SqlServer/Seed.sql}; [ "$seed" = none ] && seed=
run=$(mktemp -d /tmp/syvevex.XXXXXX)
mkdir -p "$(dirname "$db")" /tmp/SyveVex/Log /tmp/SyveVex/Print  # web.config's LogPath (uploads are saved there), the seed's PrintConfig/TmpDir
for p in src/SyveVex.vbproj stubs/SqlServer/SqlServerStandIn.vbproj stubs/Services/Services.vbproj; do
  dotnet build "$here/$p" -nologo -v q >"$run/build.log" 2>&1 || { cat "$run/build.log"; exit 1; }
done
dotnet build "$here/examples/LibraryCalls/LibraryCalls.vbproj" -nologo -v q >"$run/build.log" 2>&1 || { cat "$run/build.log"; exit 1; }  # the example, into src/bin

pids=()
stop() { rc=$?; trap - INT TERM EXIT; for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; wait; [ -z "${cupsd:-}" ] || ! flock -n -x 8 || kill "$cupsd"; rm -rf "$run"; exit $rc; }
trap stop INT TERM EXIT
waitport() { for i in $(seq 1 120); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.5; done; echo "port $1 did not open" >&2; return 1; }

mono "$here/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" --port "$dbport" --db "$db" \
  --schema "$here/src/App_Data/Schema.sql" ${seed:+--seed "$seed"} >"$run/sqlserver.log" 2>&1 &
pids+=($!)
waitport "$dbport"

# The suite's Windows services (event, print, Crystal): their UDP ports come from the database's settings.
mono "$here/stubs/Services/bin/Debug/net48/Services.exe" \
  --connection "Data Source=127.0.0.1,$dbport;Initial Catalog=SyveVex;User ID=sa;Password=syvevex;Encrypt=false" >"$run/services.log" 2>&1 &
pids+=($!)

# The label printer (clsPrintLbl): CUPS queue SyveVexLabel; cups-pdf writes each job as a PDF to /tmp/SyveVex/Labels. cupsd is started
# if none runs, and stopped at the end unless another run still holds the lock. The labels' font "3 of 9 Barcode" is Libre Barcode 39.
# The set-up takes a lock of its own; each run holds cups.lock shared (fd 8, which no server inherits) until it stops.
exec 8>/tmp/SyveVex/cups.lock 9>/tmp/SyveVex/setup.lock; flock -s 8; flock -x 9
lpstat -r | grep -q "is running" || { cupsd 8>&- 9>&- </dev/null >/dev/null 2>&1 && cupsd=$(cat /run/cups/cupsd.pid); } || echo "cupsd did not start" >&2
mkdir -p /tmp/SyveVex/Labels; printf 'Out /tmp/SyveVex/Labels\nLabel 2\nGSCall %%s -q -dCompatibilityLevel=%%s -dNOPAUSE -dBATCH -dSAFER -sDEVICE=pdfwrite -sOutputFile="%%s" -dAutoRotatePages=/None -c -f %%s\n' \
  >/etc/cups/cups-pdf-SyveVexLabel.conf
lpadmin -p SyveVexLabel -E -v cups-pdf:/SyveVexLabel -P /usr/share/ppd/cups-pdf/CUPS-PDF_noopt.ppd 2>/dev/null || echo "no label printer" >&2
fonts=/tmp/SyveVex/fonts; mkdir -p $fonts
[ -s $fonts/3of9.ttf ] || { npm pack -s --pack-destination "$run" @fontsource/libre-barcode-39@5.3.0 >/dev/null && tar xzf "$run"/*.tgz -C "$run" &&
  woff2sfnt "$run"/package/files/*-400-normal.woff >$fonts/3of9.ttf 2>/dev/null; } || { rm -f $fonts/3of9.ttf; echo "no barcode font" >&2; }
printf '<fontconfig><include>/etc/fonts/fonts.conf</include><dir>%s</dir><match target="scan"><test name="family"><string>Libre Barcode 39</string></test><edit name="family" mode="assign"><string>3 of 9 Barcode</string></edit></match></fontconfig>\n' $fonts >$fonts/fonts.conf
export FONTCONFIG_FILE=$fonts/fonts.conf
exec 9>&-

# The application lives under the virtual path /SyveVex (the code builds its links from Request.ApplicationPath).
# Its folder is src/ itself, but for web.config, which gets this run's database port.
app="$run/www/SyveVex"
mkdir -p "$app"
for f in "$here"/src/*; do [ "$(basename "$f")" = web.config ] || ln -s "$f" "$app/"; done
ln -s "$here/examples/LibraryCalls" "$app/Examples"  # the example: /SyveVex/Examples/LibraryCalls.ashx
sed "s/127\.0\.0\.1,14330/127.0.0.1,$dbport/" "$here/src/web.config" >"$app/web.config"

# The Mono FastCGI server runs from a copy with a config that keeps it alive when a finalizer throws (Mono's
# OleDbConnection, which the Excel import path creates, does: Mono has no OLE DB).
cp /usr/lib/mono/4.5/fastcgi-mono-server4.exe "$run/"
printf '<configuration><dllmap dll="fpm_helper" target="libfpm_helper.so"/><runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime></configuration>\n' \
  >"$run/fastcgi-mono-server4.exe.config"
MONO_IOMAP=all mono "$run/fastcgi-mono-server4.exe" /applications=/SyveVex:"$app" /socket=unix:"$run/fcgi.sock" \
  /logfile="$run/fastcgi.log" /loglevels=Standard >"$run/mono.out" 2>&1 8>&- &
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
    root $run/www;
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
nginx -c "$run/nginx.conf" -g "user $(id -un);" 8>&- &
pids+=($!)

for i in $(seq 1 240); do case $(curl -s -m 120 -o /dev/null -w '%{http_code}' "http://127.0.0.1:$port/SyveVex/") in 000|502) sleep 0.5;; *) break;; esac; done
echo "SyveVex is at http://127.0.0.1:$port/SyveVex/ (database stand-in on 127.0.0.1:$dbport, $db; Ctrl-C stops it)"
wait -n "${pids[@]}" || true
echo "a server stopped; its log:" >&2; tail -n 20 "$run"/*.log >&2
