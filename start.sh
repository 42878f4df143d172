#!/usr/bin/env bash
# Builds the site, lays out its web root and serves it on 127.0.0.1 until stopped (Ctrl-C or kill):
# nginx on PORT passes every request to fastcgi-mono-server4 on PORT+1.
# Usage: bash start.sh [WEBROOT] [PORT]   (defaults: run/site and 8080; WEBROOT keeps its data between starts)
set -eo pipefail
cd "$(dirname "$0")"
root="$(realpath -m "${1:-run/site}")"
port="${2:-8080}"
fcgi=$((port + 1))
state="$root.nginx"

# The site's own files; what the site has changed since an earlier start stays.
mkdir -p "$root/bin" "$root/App_Data" "$root/upload" "$root/common/javascript" "$root/common/style" "$state"
cp -rn web/. "$root/"
for part in Dalvitix.Page Dalvitix.Core.SQLite Dalvitix.Portal; do
  dotnet build "$part"/*.vbproj -nologo -v q -clp:ErrorsOnly
  cp "$part"/bin/Debug/net48/*.dll "$root/bin/"
done
npm install --no-audit --no-fund --silent
cp node_modules/jquery/dist/jquery.js stubs/thickbox/thickbox.js "$root/common/javascript/"
cp stubs/thickbox/thickbox.css "$root/common/style/"

cat > "$state/nginx.conf" <<CONF
user $(id -un) $(id -gn);
worker_processes 1;
pid $state/nginx.pid;
error_log $state/error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_max_body_size 20m;
  client_body_temp_path $state/body;
  fastcgi_temp_path $state/fastcgi;
  proxy_temp_path $state/proxy;
  uwsgi_temp_path $state/uwsgi;
  scgi_temp_path $state/scgi;
  server {
    listen 127.0.0.1:$port;
    location ~* ^/(app_data|bin)/ { return 404; }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME $root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi;
    }
  }
}
CONF

# The code joins paths with backslashes.
export MONO_IOMAP=all PATH="$PATH:/usr/sbin"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
fastcgi-mono-server4 /applications=/:"$root" /socket=tcp:127.0.0.1:$fcgi &
nginx -c "$state/nginx.conf" -p "$state" -e "$state/error.log" -g "daemon off;" &
echo "Serving $root on http://127.0.0.1:$port/"
wait -n
