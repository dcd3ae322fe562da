#!/usr/bin/env bash
# Installs what the print page needs, builds it, prepares its database and serves it on
# http://127.0.0.1:$PORT/ in the background (Mono's FastCGI server behind nginx). Run as root.
# Running it again restarts the site. "./start.sh stop" stops it.
set -euo pipefail

PORT=${PORT:-8080}
FASTCGI_PORT=$((PORT + 1))
here=$(cd "$(dirname "$0")" && pwd)
run=/tmp/crmprint
mkdir -p "$run"

stop() {
    for pidfile in "$run/fastcgi.pid" "$run/nginx.pid"; do
        if [ -f "$pidfile" ]; then
            pid=$(cat "$pidfile")
            kill "$pid" 2>/dev/null || true
            # Wait until it has ended, so that a restart finds its port free.
            while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
            rm -f "$pidfile"
        fi
    done
}

if [ "${1:-}" = "stop" ]; then
    stop
    exit 0
fi

packages="mono-devel mono-fastcgi-server4 nginx-light postgresql curl"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi

dotnet build "$here/src/App.vbproj"
dotnet build "$here/stubs/SignIn.vbproj"

# The database: the cluster started, the user and database made once, the schema applied.
pg_lsclusters -h | while read -r version cluster _; do
    pg_ctlcluster "$version" "$cluster" start 2>/dev/null || true
done
psql_admin() { su postgres -c "psql -v ON_ERROR_STOP=1 -tAc \"$1\""; }
[ "$(psql_admin "SELECT 1 FROM pg_roles WHERE rolname = 'crmprint'")" = 1 ] ||
    psql_admin "CREATE ROLE crmprint LOGIN PASSWORD 'crmprint'"
[ "$(psql_admin "SELECT 1 FROM pg_database WHERE datname = 'crmprint'")" = 1 ] ||
    psql_admin "CREATE DATABASE crmprint OWNER crmprint"
PGPASSWORD=crmprint PGOPTIONS="-c client_min_messages=warning" psql -h 127.0.0.1 -U crmprint -d crmprint -v ON_ERROR_STOP=1 -q -f "$here/src/App_Data/schema.sql"

# The sign-in stand-in is served from the same application, at /stubs/SignIn.ashx.
mkdir -p "$here/src/stubs"
ln -sf "$here/stubs/SignIn.ashx" "$here/src/stubs/SignIn.ashx"

stop
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    proxy_temp_path $run;
    scgi_temp_path $run;
    uwsgi_temp_path $run;
    server {
        listen 127.0.0.1:$PORT;
        root $here/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
cd "$here/src"
MONO_IOMAP=all nohup fastcgi-mono-server4 "/applications=/:$here/src/" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" \
    >"$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf" </dev/null >>"$run/nginx.log" 2>&1

for _ in $(seq 1 120); do
    if curl -sf -o /dev/null "http://127.0.0.1:$PORT/stubs/SignIn.ashx"; then
        echo "The print page is served at http://127.0.0.1:$PORT/CRM/CRMPrint.aspx"
        exit 0
    fi
    sleep 1
done
echo "The site did not answer; see $run/fastcgi.log" >&2
exit 1
