#!/usr/bin/env bash
# Installs what is missing, starts MariaDB with the schema, builds and serves src/ at
# http://127.0.0.1:$PORT/ (8080 by default) through fastcgi-mono-server4 behind nginx.
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
SITE=/PREFINISH  # the export upper-cases the page's folder: the site path must be upper case

missing=""
for p in mono-complete mono-fastcgi-server4 nginx-light mariadb-server; do
  dpkg -s $p >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

mysqladmin ping >/dev/null 2>&1 || service mariadb start </dev/null >/tmp/prefinish-mariadb.log 2>&1
mysql -e "CREATE DATABASE IF NOT EXISTS prefinish CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'backoffice'@'%' IDENTIFIED BY 'backoffice';
  GRANT ALL ON prefinish.* TO 'backoffice'@'%';"
mysql prefinish < src/App_Data/schema.sql

dotnet build src/App.vbproj -nologo -v q
ln -sfn "$PWD/src" $SITE

pkill -f fastcgi-mono-server4 || true
[ -f /tmp/prefinish-nginx.pid ] && kill "$(cat /tmp/prefinish-nginx.pid)" 2>/dev/null || true
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:$SITE/ /socket=tcp:127.0.0.1:$FCGI_PORT </dev/null >/tmp/prefinish-fastcgi.log 2>&1 &
cat > /tmp/prefinish-nginx.conf <<CONF
pid /tmp/prefinish-nginx.pid;
events {}
http {
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
sleep 1
nginx -c /tmp/prefinish-nginx.conf </dev/null >/tmp/prefinish-nginx.log 2>&1

for i in $(seq 120); do
  curl -sf -o /dev/null "http://127.0.0.1:$PORT/LinkOtherSystemReports/report_prefinish.aspx" && { echo "Serving http://127.0.0.1:$PORT/"; exit 0; }
  sleep 2
done
echo "The page did not answer; see /tmp/prefinish-fastcgi.log" >&2
exit 1
