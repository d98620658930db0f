#!/bin/bash
# Installs what is missing, builds the site, loads the schema and starts PostgreSQL,
# fastcgi-mono-server4 and nginx on 127.0.0.1:${PORT:-8080}. RESET_DB=1 reloads the schema.
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
PORT=${PORT:-8080}
RUN=/tmp/nsprint-$PORT
missing=""
for p in mono-devel mono-fastcgi-server4 nginx-light postgresql python3-pyftpdlib; do
    dpkg -s $p >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
    apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi
[ -f node_modules/jquery/package.json ] && [ -f node_modules/fusioncharts/package.json ] ||
    npm install --no-save --no-package-lock jquery@1.9.1 fusioncharts@3.11.3
mkdir -p jqueryui/js && cp node_modules/jquery/jquery.js jqueryui/js/jquery-1.9.0.js
mkdir -p jqueryui/FusionCharts && cp node_modules/fusioncharts/fusioncharts.js jqueryui/FusionCharts/FusionCharts.js &&
    cp node_modules/fusioncharts/fusioncharts.charts.js jqueryui/FusionCharts/
dotnet build src/App.vbproj -nologo -v q

# PostgreSQL: the database, user and password of web.config's connection string.
DB=$(sed -n 's/.*Database=\([^;]*\);.*/\1/p' web.config)
pg_lsclusters -h | grep -q online || pg_ctlcluster $(pg_lsclusters -h | head -1 | cut -d' ' -f1,2) start
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='nsprint'\"" | grep -q 1 ||
    su postgres -c "psql -qc \"CREATE ROLE nsprint LOGIN PASSWORD 'nsprint'\""
[ -n "$RESET_DB" ] && su postgres -c "dropdb --if-exists --force $DB"
if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='$DB'\"" | grep -q 1; then
    su postgres -c "createdb -O nsprint $DB"
    PGPASSWORD=nsprint psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U nsprint -d $DB -f App_Data/schema.sql
fi

# The site: Mono's ASP.NET finds stubs/vbnc first on PATH to compile the markup.
mkdir -p $RUN
[ -f $RUN/mono.pid ] && kill $(cat $RUN/mono.pid) 2>/dev/null || true
[ -f $RUN/nginx.pid ] && kill $(cat $RUN/nginx.pid) 2>/dev/null || true
[ -f $RUN/ftp.pid ] && kill $(cat $RUN/ftp.pid) 2>/dev/null || true
sleep 1
rm -f $RUN/mono.sock
PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:$ROOT /socket=unix:$RUN/mono.sock \
    /logfile=$RUN/mono.log /printlog > $RUN/mono.out 2>&1 &
echo $! > $RUN/mono.pid
for i in $(seq 1 30); do [ -S $RUN/mono.sock ] && break; sleep 1; done
chmod 777 $RUN/mono.sock
sed -e "s|@PORT@|$PORT|g" -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" nginx.conf > $RUN/nginx.conf
nginx -c $RUN/nginx.conf
nohup /usr/bin/python3 stubs/ftpserver.py 2121 $ROOT/Documents docs docs > $RUN/ftp.log 2>&1 & echo $! > $RUN/ftp.pid
echo "The page: http://127.0.0.1:$PORT/src/NSPrintPreview.aspx"
