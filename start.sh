#!/usr/bin/env bash
# Builds src and serves it at http://127.0.0.1:PORT/AspxZip.aspx (PORT: the first argument, default
# 8080): fastcgi-mono-server4 behind nginx, in the foreground; what it starts ends with it.
set -eu
port=${1:-8080}
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/src" -nologo -v q
fcgi=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
tmp=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$tmp"' EXIT
trap 'exit 0' INT TERM
cat > "$tmp/nginx.conf" <<CONF
daemon off;
pid $tmp/nginx.pid;
error_log $tmp/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $tmp/body;
    fastcgi_temp_path $tmp/fastcgi;
    proxy_temp_path $tmp/proxy;
    uwsgi_temp_path $tmp/uwsgi;
    scgi_temp_path $tmp/scgi;
    server {
        listen 127.0.0.1:$port;
        root $here/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$fcgi;
        }
    }
}
CONF
fastcgi-mono-server4 /applications=/:"$here/src/" /socket=tcp:127.0.0.1:$fcgi &
nginx -c "$tmp/nginx.conf" -p "$tmp" -e "$tmp/error.log" &
echo "serving http://127.0.0.1:$port/AspxZip.aspx"
wait -n
