#!/usr/bin/env bash
# Starts the page on this machine: MariaDB stands in for the MySQL server, and
# fastcgi-mono-server4 behind nginx for IIS. Everything it starts runs in the background.
set -e
cd "$(dirname "$0")"
run=$PWD/.run
mkdir -p "$run"
if [ -f "$run/pids" ]; then
    kill $(cat "$run/pids") 2>/dev/null || true
    while kill -0 $(cat "$run/pids") 2>/dev/null; do sleep 1; done
fi
dotnet build src -nologo -v q
[ -d "$run/db" ] || mariadb-install-db --no-defaults --datadir="$run/db" --user=root --auth-root-authentication-method=normal --lower-case-table-names=1 >"$run/db.log"
mariadbd --no-defaults --datadir="$run/db" --user=root --port=3307 --bind-address=127.0.0.1 --socket="$run/db.sock" --lower-case-table-names=1 >>"$run/db.log" 2>&1 &
echo $! >"$run/pids"
until mariadb --socket="$run/db.sock" -uroot -e 'SELECT 1' >/dev/null 2>&1; do sleep 1; done
mariadb --socket="$run/db.sock" -uroot <src/App_Data/schema.sql
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
echo $! >>"$run/pids"
cat >"$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $PWD/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
sleep 1
cat "$run/nginx.pid" >>"$run/pids"
echo "http://127.0.0.1:8080/Inventory/DeliveryOrderExportToExcel.aspx"
