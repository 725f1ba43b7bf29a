#!/usr/bin/env bash
# Starts the booking board: PostgreSQL with the schema and sample from db/, the site built into src/bin/,
# and fastcgi-mono-server4 behind nginx, both on 127.0.0.1, in the background.
# PORT (8080) and FASTCGI_PORT (9000) can be set. The sample database is loaded anew at every start.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
run=$root/.run
mkdir -p "$run"

service postgresql start
psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -qtA $*"; }
[ "$(psql_admin "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'theatre'\"")" = 1 ] || psql_admin "-c \"CREATE ROLE theatre LOGIN PASSWORD 'theatre'\""
[ "$(psql_admin "-c \"SELECT 1 FROM pg_database WHERE datname = 'theatre'\"")" = 1 ] || psql_admin "-c \"CREATE DATABASE theatre OWNER theatre\""
cat db/schema.sql db/sample.sql | PGPASSWORD=theatre psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U theatre theatre

js=src/jqueryui/js/jquery-1.9.0.js
if [ ! -f "$js" ]; then
  mkdir -p "$(dirname "$js")"
  (cd "$run" && npm pack --silent jquery@1.9.1 >/dev/null && tar -xzf jquery-1.9.1.tgz -O package/jquery.js) > "$js"
fi
dotnet build src/App.vbproj
dotnet build stubs/SignIn/SignIn.vbproj

# End what an earlier start of this script left running.
for p in "$run"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null || true; rm -f "$p"; done
sleep 1
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $root/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF
nohup fastcgi-mono-server4 /applications=/:"$root/src/" /socket=tcp:127.0.0.1:$FASTCGI_PORT > "$run/mono.log" 2>&1 &
echo $! > "$run/mono.pid"
nginx -c "$run/nginx.conf"
for i in $(seq 60); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/Theatre/TheatreBookingAppointmnets.aspx" && break
  sleep 1
done
echo "The board is at http://127.0.0.1:$PORT/ ; sign in at http://127.0.0.1:$PORT/SignIn.axd?UserCode=U1&HoCode=H1&OutletCode=OU1"
