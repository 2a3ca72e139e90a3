#!/usr/bin/env bash
# Starts MariaDB, creates the database and loads the schema when missing, builds the site and serves
# src/ through fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT (default 8080).
set -e
cd "$(dirname "$0")"
PORT=${PORT:-8080}
RUN=/tmp/packagedetailreport
mkdir -p "$RUN"

mysqladmin ping --silent 2>/dev/null || service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS pos CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
  GRANT ALL ON pos.* TO 'pos'@'localhost';"
mysql pos < src/App_Data/schema.sql

dotnet build src/PackageDetailReport.vbproj

[ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
pkill -f "fastcgi-mono-server4.*$RUN" || true
sleep 1
rm -f "$RUN/fastcgi.sock"
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=unix:"$RUN/fastcgi.sock" > "$RUN/fastcgi.log" 2>&1 &
for i in $(seq 30); do [ -S "$RUN/fastcgi.sock" ] && break; sleep 1; done
sed -e "s|@PORT@|$PORT|g" -e "s|@ROOT@|$PWD/src|g" -e "s|@RUN@|$RUN|g" nginx.conf > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf"
echo "Serving http://127.0.0.1:$PORT/PackageDetailReport.aspx"
