#!/usr/bin/env bash
# Starts the example site: example/start.sh [PORT=8080 in the environment]; example/stop.sh stops it.
# Installs what is missing (Debian packages), starts PostgreSQL and applies the schemas (build.sh's own
# database lines) and the seed, builds DMX.sln, lays out the site (assemblies in bin, the module's web
# folder as ~/DesktopModules/Welnovel/DMX, jQuery from npm), starts a local SMTP sink, the stand-ins of the
# licence and language-pack servers (stubs/Servers), the Mono FastCGI server and nginx on 127.0.0.1, and
# prints the address.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
port=${PORT:-8080}
fastcgi=127.0.0.1:$((port + 1000))
smtp=127.0.0.1:2525
run=$here/run
logs=$here/logs
mkdir -p "$run" "$logs" "$here/Portals/0" "$here/Portals/_default" "$here/Install/Language"
for f in "$run"/*.pid; do
  [ -e "$f" ] && kill -0 "$(cat "$f")" 2>/dev/null && { echo "Already running: stop it with example/stop.sh" >&2; exit 1; }
done

pkgs=()
command -v fastcgi-mono-server4 >/dev/null || pkgs+=(mono-fastcgi-server4)
command -v nginx >/dev/null || pkgs+=(nginx-light)
command -v pg_ctlcluster >/dev/null || pkgs+=(postgresql)
command -v npm >/dev/null || pkgs+=(npm)
if ((${#pkgs[@]})); then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${pkgs[@]}" >/dev/null
fi

# The database: build.sh's lines (PostgreSQL, user and database dmx, the schemas), then the seed.
pg_ctlcluster 15 main status >/dev/null 2>&1 || touch "$run/postgresql.started"
cd "$root"
eval "$(sed -n '/^# The database/,/^dotnet build/p' build.sh | sed '$d')"
db -1 -f "$here/seed.sql" >/dev/null

dotnet build DMX.sln -nologo -clp:ErrorsOnly
rm -rf "$here/bin" && mkdir "$here/bin"
for part in Welnovel.DNN.Modules.DMX.Core Welnovel.DNN.Modules.DMX.Core8 Welnovel.DNN.Modules.DMX Welnovel.DNN.Modules.DMX.WebDAV; do
  cp "$root/$part"/src/bin/Debug/*.dll "$root/$part"/src/bin/Debug/*.pdb "$here/bin/"
done
mkdir -p "$here/DesktopModules/Welnovel"
ln -sfn ../../../Welnovel.DNN.Modules.DMX/src "$here/DesktopModules/Welnovel/DMX"

jquery=$here/Resources/Shared/Scripts/jquery
if [ ! -f "$jquery/jquery-ui.min.css" ]; then
  tmp=$(mktemp -d)
  (cd "$tmp" && npm pack --silent jquery@3.7.1 jquery-ui@1.13.3 >/dev/null && tar xzf jquery-3.7.1.tgz && mkdir ui && tar xzf jquery-ui-1.13.3.tgz -C ui)
  mkdir -p "$jquery"
  cp "$tmp/package/dist/jquery.min.js" "$tmp/ui/package/dist/jquery-ui.min.js" "$tmp/ui/package/dist/themes/base/jquery-ui.min.css" "$jquery/"
  cp -r "$tmp/ui/package/dist/themes/base/images" "$jquery/"
  rm -rf "$tmp"
fi

# Mail goes to a local sink that writes every message to logs/smtp.log.
if python3 -c 'import smtpd' 2>/dev/null; then
  nohup python3 -W ignore -m smtpd -n -c DebuggingServer "$smtp" >"$logs/smtp.log" 2>&1 &
  echo $! >"$run/smtp.pid"
elif python3 -c 'import aiosmtpd' 2>/dev/null; then
  nohup python3 -m aiosmtpd -n -l "$smtp" >"$logs/smtp.log" 2>&1 &
  echo $! >"$run/smtp.pid"
else
  echo "No SMTP sink (python3 smtpd or aiosmtpd): mail to $smtp will fail" >&2
fi

# The licence server and the language-pack server can't be had: their stand-ins answer on 127.0.0.1:8099
# (web.config's appSettings DMX_LicenseServer and DMX_LanguagePackServer).
nohup mono "$root/stubs/Servers/bin/Debug/Servers.exe" 8099 "$here/packs" >"$logs/servers.log" 2>&1 &
echo $! >"$run/servers.pid"

nohup fastcgi-mono-server4 --applications=/:"$here" --socket=tcp:"$fastcgi" >"$logs/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"

mkdir -p "$run/nginx"
cat >"$run/nginx.conf" <<EOF
worker_processes 1; pid $run/nginx.pid; error_log $logs/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $logs/nginx-access.log; client_max_body_size 100m; charset utf-8;
  client_body_temp_path $run/nginx/body; fastcgi_temp_path $run/nginx/fastcgi; proxy_temp_path $run/nginx/proxy;
  uwsgi_temp_path $run/nginx/uwsgi; scgi_temp_path $run/nginx/scgi;
  server {
    listen 127.0.0.1:$port; root $here; index Default.aspx;
    location / {
      fastcgi_pass $fastcgi; include /etc/nginx/fastcgi_params; fastcgi_read_timeout 300;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO ""; fastcgi_index Default.aspx;
    }
    # WebDAV folders end in '/': they go to dmxdav.axd as they are, without the default page appended.
    location /dmxdav.axd/ {
      fastcgi_pass $fastcgi; include /etc/nginx/fastcgi_params; fastcgi_read_timeout 300;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO "";
    }
  }
}
EOF
nginx -c "$run/nginx.conf" -p "$run/nginx"

# The first request compiles the pages. On its first request in a portal the module saves web.config
# (it registers its WebDAV handlers), Mono restarts the application and that request gets no answer: so
# each try waits 20 s at most.
for _ in $(seq 120); do
  code=$(curl -s -m 20 -o /dev/null -w '%{http_code}' "http://localhost:$port/" || true)
  [ "$code" = 200 ] && break
  sleep 1
done
[ "$code" = 200 ] || { echo "The site does not answer (HTTP $code): see example/logs/" >&2; exit 1; }
echo "http://localhost:$port/"
