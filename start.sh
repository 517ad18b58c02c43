#!/usr/bin/env bash
# Starts the site on http://127.0.0.1:$PORT (8080 by default): installs what is missing, loads the
# schema into PostgreSQL, builds the page and the sign-in stand-in, then runs Mono's FastCGI server
# behind nginx. Running it again restarts the servers.
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}

PACKAGES="postgresql mono-fastcgi-server4 libmono-system-web-extensions4.0-cil nginx-light"
if ! dpkg -s $PACKAGES >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $PACKAGES >/dev/null
fi

pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
psql_admin() { runuser -u postgres -- psql -qtAc "$1"; }
[ -n "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname = 'theatre'")" ] || psql_admin "CREATE ROLE theatre LOGIN PASSWORD 'theatre'"
[ -n "$(psql_admin "SELECT 1 FROM pg_database WHERE datname = 'theatre'")" ] || psql_admin "CREATE DATABASE theatre OWNER theatre"
PGPASSWORD=theatre psql -q -h 127.0.0.1 -U theatre -d theatre -f src/App_Data/Schema.sql

dotnet build -nologo -v q src/App.vbproj
dotnet build -nologo -v q stubs/Login.vbproj
cp stubs/Login.aspx src/Login.aspx

mkdir -p .run
for pidfile in .run/fastcgi.pid .run/nginx.pid; do
  [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 1
setsid fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:$FASTCGI_PORT >.run/fastcgi.log 2>&1 < /dev/null &
echo $! > .run/fastcgi.pid
cat > .run/nginx.conf <<CONF
pid $PWD/.run/nginx.pid;
error_log $PWD/.run/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $PWD/src;
    location / {
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
nginx -p "$PWD/.run" -c "$PWD/.run/nginx.conf"

for _ in $(seq 60); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/Login.aspx" && break
  sleep 1
done
echo "Open http://127.0.0.1:$PORT/PostOperativeChecklist.aspx?Tbslno=1"
