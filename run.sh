#!/usr/bin/env bash
# ./run.sh start: starts MariaDB (creating the database where missing), builds src and serves the page
#   at http://127.0.0.1:8080/SaleReportRealTimeData.aspx?action=GenarateGridViewOnLoad
# ./run.sh test:  the same, then runs the tests and stops what it started
# ./run.sh stop:  stops what start started. Logs go to log/.
set -e
cd "$(dirname "$0")"
top=$PWD
mkdir -p log

start() {
  if ! mariadb-admin ping >/dev/null 2>&1; then
    service mariadb start >log/mariadb.log 2>&1
    touch log/mariadb.started
  fi
  mariadb -e "CREATE DATABASE IF NOT EXISTS pos; CREATE USER IF NOT EXISTS pos@localhost IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@localhost"
  mariadb pos <db/schema.sql
  dotnet build src -nologo -v q
  fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000 >log/fastcgi.log 2>&1 &
  echo $! >log/fastcgi.pid
  cat >log/nginx.conf <<CONF
pid $top/log/nginx.pid;
error_log $top/log/nginx-error.log;
events {}
http {
  access_log $top/log/nginx-access.log;
  server {
    listen 127.0.0.1:8080;
    root $top/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
  nginx -p "$top/log" -c "$top/log/nginx.conf"
  echo "Serving http://127.0.0.1:8080/SaleReportRealTimeData.aspx?action=GenarateGridViewOnLoad"
}

stop() {
  [ -f log/nginx.pid ] && nginx -p "$top/log" -c "$top/log/nginx.conf" -s stop 2>/dev/null || true
  [ -f log/fastcgi.pid ] && kill "$(cat log/fastcgi.pid)" 2>/dev/null || true
  rm -f log/fastcgi.pid
  if [ -f log/mariadb.started ]; then service mariadb stop >>log/mariadb.log 2>&1; rm log/mariadb.started; fi
}

case "$1" in
  start) start ;;
  stop) stop ;;
  test) trap stop EXIT; start; dotnet test tests ;;
  *) echo "usage: $0 start|test|stop" >&2; exit 2 ;;
esac
