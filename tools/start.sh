#!/bin/bash
# Serves src/ at http://127.0.0.1:${PORT:-8080}/: installs what is missing (mono-fastcgi-server4,
# nginx, mono-devel), builds src, makes the autoprov database, starts fastcgi-mono-server4 on
# 127.0.0.1:${FCGI_PORT:-9000} and nginx before it, in the background (pid files, config and logs in
# $RUN, default /tmp/autoprov-web). `bash tools/start.sh stop` stops both.
set -e
cd "$(dirname "$0")/.."
RUN=${RUN:-/tmp/autoprov-web}; PORT=${PORT:-8080}; FCGI_PORT=${FCGI_PORT:-9000}; SRC=$(pwd)/src
stop() { for p in "$RUN"/nginx.pid "$RUN"/mono.pid; do
  [ -f "$p" ] || continue; pid=$(cat "$p"); kill "$pid" 2>/dev/null || true
  for i in $(seq 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.2; done; rm -f "$p"; done; }
stop; [ "$1" = stop ] && exit 0
pkgs=""; command -v fastcgi-mono-server4 >/dev/null || pkgs="mono-fastcgi-server4"
command -v nginx >/dev/null || pkgs="$pkgs nginx"
[ -f /usr/lib/mono/4.5/System.Web.dll ] || pkgs="$pkgs mono-devel"
[ -z "$pkgs" ] || { apt-get update && apt-get install -y --no-install-recommends $pkgs; }
dotnet build src/App.vbproj
bash tools/db.sh autoprov
mkdir -p "$RUN/tmp"
listening() { grep -q "0100007F:$(printf %04X "$FCGI_PORT") 00000000:0000 0A" /proc/net/tcp; }
listening && { echo "127.0.0.1:$FCGI_PORT is already in use: set FCGI_PORT" >&2; exit 1; }
# ASP.NET writes its temporary files under TMPDIR, mono its settings under HOME.
HOME="$RUN" TMPDIR="$RUN/tmp" setsid fastcgi-mono-server4 --applications=/:"$SRC" \
  --socket=tcp:127.0.0.1:$FCGI_PORT --logfile="$RUN/mono.log" --loglevels=Standard \
  </dev/null >"$RUN/mono.out" 2>&1 & echo $! > "$RUN/mono.pid"
cat > "$RUN/nginx.conf" <<EOF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/tmp/body; fastcgi_temp_path $RUN/tmp/fastcgi;
  proxy_temp_path $RUN/tmp/proxy; uwsgi_temp_path $RUN/tmp/uwsgi; scgi_temp_path $RUN/tmp/scgi;
  server {
    listen 127.0.0.1:$PORT;
    root $SRC;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
EOF
nginx -c "$RUN/nginx.conf" -p "$RUN" -e "$RUN/nginx-error.log"
for i in $(seq 60); do listening && break; sleep 0.5; done
listening || { echo "fastcgi-mono-server4 is not listening: see $RUN/mono.out" >&2; exit 1; }
echo "Serving $SRC at http://127.0.0.1:$PORT/ (logs in $RUN)"
