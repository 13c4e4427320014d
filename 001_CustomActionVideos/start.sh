#!/usr/bin/env bash
# Starts the 001 custom action page: nginx-light on 127.0.0.1:8081 in front of fastcgi-mono-server4 (unix socket),
# serving the web application (src: WebForm1.aspx, Global.asax, Web.config, bin/) together with the CRM web
# stand-in page (stubs/web/Login.aspx). Builds first when needed, starts the CRM stand-in (stubs/crm/crm.sh).
# Idempotent; `start.sh stop` ends only what it started (by PID). Config, logs and the site folder: .work/001/.
set -eo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
root="$(dirname "$here")"
work="$root/.work/001"
port=8081
url="http://127.0.0.1:$port/Login.aspx"

stop_all() {
  for f in "$work"/nginx.pid "$work"/fastcgi.pid; do
    [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
  done
}
alive() { [ -f "$work/$1.pid" ] && kill -0 "$(cat "$work/$1.pid")" 2>/dev/null; }

if [ "${1:-}" = stop ]; then stop_all; exit 0; fi
cd "$root"
. stubs/crm/crm.sh start

stamp="$work/build.stamp"
mkdir -p "$work"
# A change to the sources (code, pages, Web.config, the stand-ins) rebuilds and restarts the servers.
if [ ! -f "$here/src/bin/CustomActionVideos.dll" ] || [ ! -f "$stamp" ] || [ -n "$(find "$here/src" stubs/Valraria.Data \
    stubs/web \( -name bin -o -name obj \) -prune -o \( -name '*.cs*' -o -name '*.as?x' -o -name Web.config \) \
    -newer "$stamp" -print | head -1)" ]; then
  dotnet build "$here/src/CustomActionVideos.csproj" -nologo -v:q -clp:ErrorsOnly
  touch "$stamp"
  stop_all
fi

if alive fastcgi && alive nginx; then echo "$url"; exit 0; fi
stop_all
mkdir -p "$work/site" "$work/nginx-tmp"
# The ASP.NET application: the page's files and the stand-in page in one folder.
for f in WebForm1.aspx Global.asax Web.config bin; do ln -sfn "$here/src/$f" "$work/site/$f"; done
ln -sfn "$root/stubs/web/Login.aspx" "$work/site/Login.aspx"
rm -f "$work/fastcgi.sock"

cat > "$work/nginx.conf" <<CONF
user $(id -un);
worker_processes 1;
daemon off;
pid $work/nginx-master.pidfile;
error_log $work/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $work/nginx-access.log;
  client_body_temp_path $work/nginx-tmp/body;
  fastcgi_temp_path $work/nginx-tmp/fastcgi;
  proxy_temp_path $work/nginx-tmp/proxy;
  uwsgi_temp_path $work/nginx-tmp/uwsgi;
  scgi_temp_path $work/nginx-tmp/scgi;
  server {
    listen 127.0.0.1:$port;
    root $work/site;
    location = / { return 302 /Login.aspx; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$work/fastcgi.sock;
    }
  }
}
CONF

nohup fastcgi-mono-server4 --applications=/:"$work/site" --socket=unix:"$work/fastcgi.sock" \
  --logfile="$work/fastcgi.log" --loglevels=Standard >"$work/fastcgi.out" 2>&1 &
echo $! > "$work/fastcgi.pid"
nohup nginx -p "$work" -c "$work/nginx.conf" >"$work/nginx.out" 2>&1 &
echo $! > "$work/nginx.pid"

# The first request compiles the pages: wait until the stand-in page answers.
for _ in $(seq 1 120); do
  curl -sf -o /dev/null "$url" && { echo "$url"; exit 0; }
  alive fastcgi && alive nginx || break
  sleep 1
done
echo "001 did not start; see $work/fastcgi.out, $work/nginx-error.log" >&2
stop_all
exit 1
