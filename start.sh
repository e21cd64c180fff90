#!/bin/bash
# Builds the site and serves it at http://127.0.0.1:8080/login.aspx against a local MariaDB.
set -e
cd "$(dirname "$0")"
PKGS="mono-fastcgi-server4 nginx-light mariadb-server curl"
dpkg -s $PKGS >/dev/null 2>&1 || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $PKGS; }
dotnet build src
service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS pos; CREATE USER IF NOT EXISTS pos@localhost IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@localhost"
mysql pos < schema.sql
cat > /etc/nginx/sites-enabled/pos <<END
server { listen 127.0.0.1:8080; location / { root $PWD/src; fastcgi_pass 127.0.0.1:9000; include /etc/nginx/fastcgi_params;
  fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; } }
END
pkill -f fastcgi-mono-server4 || true
nohup fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000 > /tmp/fastcgi-mono.log 2>&1 &
nginx -s reload 2>/dev/null || nginx
curl -sf --retry 60 --retry-connrefused --retry-delay 2 -o /dev/null http://127.0.0.1:8080/login.aspx
