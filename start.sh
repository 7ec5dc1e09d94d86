#!/bin/bash
# Builds the web site and starts it on 127.0.0.1, with a new empty database:
#   ./start.sh [NAME PORT]     (default: main 8080)
#   ./start.sh stop [NAME]     (default: every instance)
# Each instance has its site in run/NAME, its database autoprov_NAME, its own
# fastcgi-mono-server4 (on PORT+1000) and nginx (on PORT).
set -eu
cd "$(dirname "$0")"
root=$PWD

stop() {
  for pidfile in run/$1*.pid; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
    rm -f "$pidfile"
  done
}
if [ "${1:-}" = stop ]; then stop "${2:-}"; exit 0; fi

name=${1:-main}
port=${2:-8080}
site=$root/run/$name
stop "$name"
mkdir -p run

dotnet build LicenseCalculation/src/App.vbproj -o run/build -v quiet -nologo
dotnet build stubs/SignIn/SignIn.vbproj -o run/build -v quiet -nologo
rm -rf "$site"
mkdir -p "$site/bin"
cp -r HelpersAutoprov/web/. LicenseCalculation/web/. "$site/"
cp stubs/SignIn/signin.ashx "$site/"
cp /usr/share/javascript/jquery/jquery.min.js "$site/js/"
cp run/build/*.dll "$site/bin/"
sed -i "s/Database=autoprov;/Database=autoprov_$name;/" "$site/web.config"

# MariaDB, with a new empty database for this instance.
pgrep -x mariadbd >/dev/null || service mariadb start >/dev/null
mysql -e "DROP DATABASE IF EXISTS autoprov_$name; CREATE DATABASE autoprov_$name;
  CREATE USER IF NOT EXISTS 'autoprov'@'localhost' IDENTIFIED BY 'autoprov';
  CREATE USER IF NOT EXISTS 'autoprov'@'127.0.0.1' IDENTIFIED BY 'autoprov';
  GRANT ALL ON autoprov_$name.* TO 'autoprov'@'localhost';
  GRANT ALL ON autoprov_$name.* TO 'autoprov'@'127.0.0.1';"
mysql "autoprov_$name" < HelpersAutoprov/db/schema.sql

# The web server: nginx in front of fastcgi-mono-server4.
fport=$((port + 1000))
setsid fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$fport > "run/$name.fastcgi.log" 2>&1 < /dev/null &
echo $! > "run/$name.fastcgi.pid"
mkdir -p "run/$name.nginx"
cat > "run/$name.nginx.conf" <<CONF
pid $root/run/$name.nginx.pid;
error_log $root/run/$name.nginx/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $root/run/$name.nginx;
  fastcgi_temp_path $root/run/$name.nginx;
  proxy_temp_path $root/run/$name.nginx;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fport;
    }
  }
}
CONF
nginx -c "$root/run/$name.nginx.conf"

for i in $(seq 60); do
  curl -sf -o /dev/null "http://127.0.0.1:$port/services.aspx?aes_sample" && break
  sleep 1
done
echo "Started $name on http://127.0.0.1:$port/ (database autoprov_$name)"
