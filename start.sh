#!/usr/bin/env bash
# Starts the site on 127.0.0.1:$STOCKCARD_PORT (8080 by default): MariaDB with the schema loaded,
# the page built into src/bin, fastcgi-mono-server4 on the next port and nginx in front of it.
# Logs and pids go to .run/; `bash start.sh stop` ends what it started.
set -e
cd "$(dirname "$0")"
port=${STOCKCARD_PORT:-8080}
run=$PWD/.run
mkdir -p "$run"
for pid in "$run"/*.pid; do [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; rm -f "$pid"; done
[ "$1" = stop ] && exit 0

service mariadb start >"$run/mariadb.log" 2>&1 || { cat "$run/mariadb.log"; exit 1; }
mysql -uroot < db/schema.sql
dotnet build src/App.vbproj -nologo -v q >"$run/build.log" || { cat "$run/build.log"; exit 1; }

export MONO_IOMAP=all
setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$((port + 1)) \
    </dev/null >"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
cat >"$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:$port;
        root $PWD/src;
        location / {
            fastcgi_pass 127.0.0.1:$((port + 1));
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
setsid nginx -c "$run/nginx.conf" </dev/null >"$run/nginx.log" 2>&1 &

url=http://127.0.0.1:$port/StockCardXML.aspx
for i in $(seq 120); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
curl -sf -o /dev/null "$url" || { echo "the site did not answer at $url; see $run/" >&2; exit 1; }
echo "$url"
