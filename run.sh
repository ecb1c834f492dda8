#!/usr/bin/env bash
# ./run.sh       builds the page, makes sure PostgreSQL runs with the crm role, database and schema,
#                and serves the site on http://127.0.0.1:8080 until stopped (Ctrl+C).
# ./run.sh test  the same on a fresh database, then runs the tests and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD run=/tmp/crm-sla-policy
export PATH="$root/stubs:$PATH"
mkdir -p $run
dotnet build src/App.vbproj -nologo -v q

pg_started=
if pg_lsclusters -h | grep -q ' down '; then pg_ctlcluster 15 main start; pg_started=1; fi
pgsql() { su postgres -c "psql -qtAc \"$1\""; }
[ "$(pgsql "SELECT 1 FROM pg_roles WHERE rolname = 'crm'")" = 1 ] || pgsql "CREATE ROLE crm LOGIN PASSWORD 'crm'"
[ "${1:-}" = test ] && pgsql "DROP DATABASE IF EXISTS crm"
if [ "$(pgsql "SELECT 1 FROM pg_database WHERE datname = 'crm'")" != 1 ]; then
  pgsql "CREATE DATABASE crm OWNER crm"
  PGPASSWORD=crm psql -q -h 127.0.0.1 -U crm -d crm -f src/schema.sql
fi

cat > $run/nginx.conf <<CONF
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $root;
    location / {
      fastcgi_pass 127.0.0.1:9000;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
fastcgi-mono-server4 /applications=/:$root /socket=tcp:127.0.0.1:9000 > $run/fastcgi.log 2>&1 &
fcgi=$!
nginx -c $run/nginx.conf
trap 'nginx -c $run/nginx.conf -s stop; kill $fcgi; [ -z "$pg_started" ] || pg_ctlcluster 15 main stop' EXIT
curl -sf --retry 60 --retry-all-errors --retry-delay 2 -o $run/ready.html http://127.0.0.1:8080/stubs/Login.aspx
echo "form: http://127.0.0.1:8080/src/CRMNewSLAPolicy.aspx?slno=new"
echo "list: http://127.0.0.1:8080/stubs/SLAPolicyList.html"
if [ "${1:-}" = test ]; then dotnet test tests -nologo; else wait $fcgi; fi
