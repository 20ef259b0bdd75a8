#!/usr/bin/env bash
# Starts PostgreSQL (creating the database, its user and its tables when missing), builds the site
# and serves it at http://127.0.0.1:8080/Default.aspx through nginx and fastcgi-mono-server4, both
# in the background. Run it as root. The server works in run/, where the page's bill file lands.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD

pg_ctlcluster 15 main status > /dev/null || pg_ctlcluster 15 main start
as_postgres() { runuser -u postgres -- psql -qtA -c "$1"; }
[ -n "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'fennoren'")" ] || as_postgres "CREATE USER fennoren PASSWORD 'fennoren'"
[ -n "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'fennoren'")" ] || as_postgres "CREATE DATABASE fennoren OWNER fennoren"
PGOPTIONS=--client-min-messages=warning PGPASSWORD=fennoren psql -q -h localhost -U fennoren -d fennoren -v ON_ERROR_STOP=1 -f src/App_Data/Schema.sql

dotnet build src/Fennoren.vbproj -nologo -v q

mkdir -p run
cd run
for pidfile in nginx.pid fastcgi.pid; do
    pid=$(cat $pidfile 2> /dev/null) || continue
    while kill "$pid" 2> /dev/null; do sleep 0.2; done
done
nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > fastcgi.log 2>&1 &
echo $! > fastcgi.pid
nginx -p "$root/run/" -c "$root/nginx.conf"
for i in $(seq 30); do
    (: < /dev/tcp/127.0.0.1/9000) 2> /dev/null && break
    sleep 1
done
echo "Serving http://127.0.0.1:8080/Default.aspx"
