#!/usr/bin/env bash
# Starts the report: MariaDB, the ASP.NET host (fastcgi-mono-server4) on src/ and nginx in front.
# Run as root from the checkout. Ports: DB_PORT (must match src/web.config), FCGI_PORT, WEB_PORT.
set -euo pipefail
cd "$(dirname "$0")"
DB_PORT=${DB_PORT:-3307}
FCGI_PORT=${FCGI_PORT:-9000}
WEB_PORT=${WEB_PORT:-8080}
RUN=$PWD/.run
mkdir -p "$RUN"

missing=""
for p in mono-fastcgi-server4 nginx-light mariadb-server curl; do
    dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

dotnet build src/App.vbproj -nologo -v q

new_db=0
if [ ! -d "$RUN/db" ]; then
    mariadb-install-db --user=root --datadir="$RUN/db" >"$RUN/db.log" 2>&1
    new_db=1
fi
mariadbd --user=root --datadir="$RUN/db" --socket="$RUN/db.sock" --port="$DB_PORT" \
    --bind-address=127.0.0.1 --pid-file="$RUN/db.pidfile" >>"$RUN/db.log" 2>&1 &
echo $! >"$RUN/db.pid"
for i in $(seq 60); do
    mariadb -S "$RUN/db.sock" -uroot -e "SELECT 1" >/dev/null 2>&1 && break
    sleep 1
done
if [ $new_db = 1 ]; then
    mariadb -S "$RUN/db.sock" -uroot -e "CREATE DATABASE pos CHARACTER SET utf8mb4;
        CREATE USER 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
        GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';"
    mariadb -S "$RUN/db.sock" -uroot pos <db/schema.sql
fi

fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:"$FCGI_PORT" >"$RUN/fcgi.log" 2>&1 &
echo $! >"$RUN/fcgi.pid"

mkdir -p "$RUN/nginx"
cat >"$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/nginx/body;
    proxy_temp_path $RUN/nginx/proxy;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $PWD/src;
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf" &
echo $! >"$RUN/nginx.pid"

URL="http://127.0.0.1:$WEB_PORT/Reports/Report_Promotions.aspx"
for i in $(seq 120); do
    curl -sf -o /dev/null "$URL" && break
    sleep 1
done
echo "$URL"
