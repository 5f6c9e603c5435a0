#!/usr/bin/env bash
# Builds the site, starts MariaDB with the edi database and serves src/ through
# fastcgi-mono-server4 behind nginx on 127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
run=${TMPDIR:-/tmp}/edi-site
mkdir -p "$run"
dotnet build src/App.vbproj -nologo -v q
service mariadb start > /dev/null
mysql -e "CREATE DATABASE IF NOT EXISTS edi; CREATE USER IF NOT EXISTS 'edi'@'127.0.0.1' IDENTIFIED BY 'edi';
  GRANT ALL ON edi.* TO 'edi'@'127.0.0.1';"
mysql edi < db/schema.sql
if [ -f "$run/fastcgi.pid" ]; then
  old=$(cat "$run/fastcgi.pid")
  kill "$old" 2> /dev/null || true
  while kill -0 "$old" 2> /dev/null; do sleep 1; done
fi
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
cat > "$run/nginx.conf" <<EOF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  server {
    listen 127.0.0.1:8080;
    root $PWD/src;
    access_log off;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
EOF
if [ -f "$run/nginx.pid" ]; then nginx -c "$run/nginx.conf" -s stop 2> /dev/null || true; sleep 1; fi
nginx -c "$run/nginx.conf"
# The first request compiles the page; wait for it.
for i in $(seq 60); do
  curl -sf -o /dev/null http://127.0.0.1:8080/EDI.aspx && break
  sleep 2
done
echo http://127.0.0.1:8080/EDI.aspx
