#!/usr/bin/env bash
# Builds the page, starts PostgreSQL (loading db/ into a new database) and serves the page through
# fastcgi-mono-server4 behind nginx on 127.0.0.1:$PORT.  --fresh drops the database first.
set -euo pipefail
cd "$(dirname "$0")"
top=$PWD run=$PWD/.run port=${PORT:-8080}
mkdir -p "$run/tmp" "$run/nginx"
export TMPDIR=$run/tmp

dotnet build src/App.vbproj -nologo -v quiet
# the script libraries that the page's head names, from npm (see package.json and the README)
[ -d node_modules ] || npm ci --no-audit --no-fund
mkdir -p src/Script src/jqueryui/js src/jqueryui/css/cupertino
cp node_modules/jquery/dist/jquery.min.js src/Script/jquery-1.4.1.min.js
cp node_modules/jquery-validation/dist/jquery.validate.js src/Script/jquery.validate.js
tail -n +2 node_modules/jquery-ui/jquery-ui.js > src/jqueryui/js/jquery-ui-1.10.0.min.js  # drops its require('jquery') line
cp node_modules/jquery-ui/themes/cupertino/jquery-ui.css src/jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css
cp -r node_modules/jquery-ui/themes/cupertino/images src/jqueryui/css/cupertino/
"$top/stop.sh" --site

pgver=$(ls /etc/postgresql | sort -n | tail -n 1)
pg_ctlcluster "$pgver" main start 2>/dev/null || pg_ctlcluster "$pgver" main status >/dev/null
psql_pg() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -qtAX "$@"; }
[ "${1:-}" = --fresh ] && psql_pg -c "DROP DATABASE IF EXISTS deptissue WITH (FORCE)"
[ -n "$(psql_pg -c "SELECT 1 FROM pg_roles WHERE rolname = 'deptissue'")" ] ||
    psql_pg -c "CREATE ROLE deptissue LOGIN PASSWORD 'deptissue'"
if [ -z "$(psql_pg -c "SELECT 1 FROM pg_database WHERE datname = 'deptissue'")" ]; then
    psql_pg -c "CREATE DATABASE deptissue OWNER deptissue"
    PGPASSWORD=deptissue psql -h 127.0.0.1 -U deptissue -d deptissue -v ON_ERROR_STOP=1 -q -f db/schema.sql -f db/seed.sql
fi

PATH=$top/stubs:$PATH nohup fastcgi-mono-server4 --applications=/:"$top/src" --socket=unix:"$run/fastcgi.sock" \
    --logfile="$run/fastcgi.log" --loglevels=Standard > "$run/fastcgi.out" 2>&1 &
echo $! > "$run/fastcgi.pid"

cat > "$run/nginx.conf" <<CONF
user root;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/nginx/body;
    fastcgi_temp_path $run/nginx/fastcgi;
    proxy_temp_path $run/nginx/proxy;
    uwsgi_temp_path $run/nginx/uwsgi;
    scgi_temp_path $run/nginx/scgi;
    server {
        listen 127.0.0.1:$port;
        root $top/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_split_path_info ^(.+?\.aspx)(/.*)$;
            fastcgi_param PATH_INFO \$fastcgi_path_info;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass unix:$run/fastcgi.sock;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"

for _ in $(seq 1 120); do
    if curl -sf -o /dev/null "http://127.0.0.1:$port/DepartmentIssue.aspx"; then
        echo "The page is at http://127.0.0.1:$port/DepartmentIssue.aspx"
        exit 0
    fi
    sleep 1
done
echo "The page did not answer; see $run/fastcgi.out and $run/nginx-error.log" >&2
exit 1
