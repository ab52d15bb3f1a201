#!/usr/bin/env bash
# The lab portal's sample collection page: bash site.sh install | start | test
#   install: Debian's mono, fastcgi-mono-server4, nginx and postgresql, npm's jquery; builds bin/App.dll
#   start:   PostgreSQL with db/schema.sql, fastcgi-mono-server4 behind nginx on 127.0.0.1:8080
#   test:    install, start, then the tests in tests/
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
PORT=8080

install() {
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 nginx postgresql >/dev/null
    npm install --no-audit --no-fund
    dotnet build src/App.vbproj -nologo -v q
}

start() {
    mkdir -p App_Data
    local cluster
    cluster=$(pg_lsclusters -h | head -n 1 | awk '{print $1, $2}')
    pg_ctlcluster $cluster start >/dev/null 2>&1 || true
    if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'labportal'\"" | grep -q 1; then
        su postgres -c "psql -q -c \"CREATE ROLE labportal LOGIN PASSWORD 'labportal'\" -c 'CREATE DATABASE labportal OWNER labportal'"
        PGPASSWORD=labportal psql -h 127.0.0.1 -U labportal -d labportal -q -v ON_ERROR_STOP=1 -f db/schema.sql
    fi
    pkill -f fastcgi-mono-server4 || true
    pkill -f "App_Data/nginx.conf" || true
    sleep 1
    PATH="$ROOT/stubs:$PATH" nohup fastcgi-mono-server4 /applications=/:"$ROOT" /socket=tcp:127.0.0.1:9000 >App_Data/fastcgi.log 2>&1 &
    cat >App_Data/nginx.conf <<CONF
events {}
pid $ROOT/App_Data/nginx.pid;
error_log $ROOT/App_Data/nginx.error.log;
http {
    include /etc/nginx/mime.types;
    access_log off;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT;
        location /node_modules/ { }
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    nginx -c "$ROOT/App_Data/nginx.conf"
    for _ in $(seq 120); do
        curl -fs -o /dev/null "http://127.0.0.1:$PORT/stubs/SignIn.aspx" && break
        sleep 2
    done
    echo "Sign in: http://127.0.0.1:$PORT/stubs/SignIn.aspx?UserCode=U1&HoCode=MH01&LPRHCode=RH01"
}

case "${1:-}" in
    install) install ;;
    start) start ;;
    test) install; start; dotnet test tests/App.Tests.vbproj ;;
    *) echo "usage: bash site.sh install|start|test" >&2; exit 2 ;;
esac
