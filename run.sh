#!/usr/bin/env bash
# Installs what is missing, builds, brings up PostgreSQL with db/schema.sql and the Oracle
# stand-in functions, and serves the site on http://127.0.0.1:$PORT/ (8080 unless set).
#   bash run.sh serve   leaves the site served over an empty database
#   bash run.sh test    then runs the tests against it
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
missing=""
for package in mono-devel mono-fastcgi-server4 nginx-light postgresql; do
    dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
dotnet build src/App.vbproj -nologo -v q -clp:ErrorsOnly

# A fresh database: the site's connection string in site/web.config names it.
mkdir -p run
[ -f run/nginx.pid ] && kill "$(cat run/nginx.pid)" 2>/dev/null || true
pkill -f "fastcgi-mono-server4.*127.0.0.1:$FCGI_PORT" || true
pg_ctlcluster $(pg_lsclusters -h | awk 'NR==1 {print $1, $2}') start 2>/dev/null || true
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
DROP DATABASE IF EXISTS lab WITH (FORCE);
DO $$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'lab') THEN CREATE ROLE lab LOGIN PASSWORD 'lab'; END IF; END $$;
CREATE DATABASE lab OWNER lab;
SQL
PGPASSWORD=lab psql -q -h 127.0.0.1 -U lab -d lab -v ON_ERROR_STOP=1 -f stubs/oracle.sql -f db/schema.sql

# The host: fastcgi-mono-server4 behind nginx.
rm -f site/error.log
sed -e "s#@SITE@#$PWD/site#g" -e "s#@RUN@#$PWD/run#g" -e "s/@PORT@/$PORT/" -e "s/@FCGI_PORT@/$FCGI_PORT/" stubs/nginx.conf > run/nginx.conf
nohup fastcgi-mono-server4 --applications=/:"$PWD/site" --socket=tcp:127.0.0.1:"$FCGI_PORT" >run/fastcgi.log 2>&1 &
nginx -c "$PWD/run/nginx.conf"
for _ in $(seq 60); do
    curl -sf "http://127.0.0.1:$PORT/SignIn.ashx" >/dev/null && break
    sleep 1
done
echo "Serving http://127.0.0.1:$PORT/LabResult/LRAjaxRequest.aspx"

if [ "${1:-}" = test ]; then
    dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly
    set +e
    LAB_URL="http://127.0.0.1:$PORT" mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Tests.dll | tee run/tests.log
    status=${PIPESTATUS[0]}
    awk '/Tests  Total:/ { gsub(",", ""); print "xunit: " $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }' run/tests.log
    exit "$status"
fi
