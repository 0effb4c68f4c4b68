#!/bin/bash
# Builds the page, creates src/App_Data/shopaid.db from the schema when it is missing, and serves src/
# on http://127.0.0.1:8080/Vellelia.aspx: nginx stands in for IIS and hands the requests to
# fastcgi-mono-server4 (ASP.NET on Mono). Stops both on Ctrl-C or when it is killed.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build src
[ -f src/App_Data/shopaid.db ] || sqlite3 src/App_Data/shopaid.db < src/App_Data/shopaid.sql
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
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
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9000 &
mono_pid=$!
nginx -c "$run/nginx.conf" &
nginx_pid=$!
trap 'kill $nginx_pid $mono_pid 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
echo "Serving http://127.0.0.1:8080/Vellelia.aspx"
wait
