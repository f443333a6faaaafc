#!/usr/bin/env bash
# Starts the site: PostgreSQL with the schema and the Oracle stand-in (database "lab", made once),
# the build, and mono-fastcgi-server4 behind nginx, both on 127.0.0.1. Settings: PORT, the site's
# port (8080); FCGI_PORT, the port nginx hands requests on to (9000). Run as root.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
run=/tmp/lab-site
mkdir -p "$run"

pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
if [ -z "$(su postgres -c "psql -Atc \"SELECT 1 FROM pg_database WHERE datname = 'lab'\"")" ]; then
    su postgres -c "psql -qc \"CREATE ROLE lab LOGIN PASSWORD 'lab'\"" 2>/dev/null || true
    su postgres -c "createdb -O lab lab"
    PGPASSWORD=lab psql -q -v ON_ERROR_STOP=1 -h localhost -U lab -d lab -f stubs/oracle.sql -f src/App_Data/schema.sql
fi

dotnet build src/App.vbproj -nologo -v q

# A site started before is stopped first.
pkill -f "nginx -c $run/nginx.conf" || true
pkill -f "fastcgi-mono-server4.exe .*/socket=tcp:127.0.0.1:$FCGI_PORT" || true
sleep 1
setsid fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:"$FCGI_PORT" \
    >"$run/fastcgi.log" 2>&1 < /dev/null &

cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    proxy_temp_path $run/proxy;
    uwsgi_temp_path $run/uwsgi;
    scgi_temp_path $run/scgi;
    server {
        listen 127.0.0.1:$PORT;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"

url="http://127.0.0.1:$PORT/LRAjaxRequest.aspx"
for i in $(seq 60); do
    curl -fs -o /dev/null "$url" && break
    sleep 1
done
curl -fs -o /dev/null "$url" || { echo "The site did not answer; see $run/fastcgi.log" >&2; exit 1; }
echo "The site answers at $url"
