#!/usr/bin/env bash
# Builds, starts and tests the blood bank separation form on this machine.
#   ./run.sh start   install what is missing, build, start PostgreSQL (schema loaded) and the site on :8080
#   ./run.sh test    start, then run the tests against the running site
#   ./run.sh stop    stop the site (PostgreSQL keeps running)
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run PORT=8080 FCGI_PORT=9000
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

install() {
    local missing=()
    command -v mono >/dev/null || missing+=(mono-complete)
    command -v nginx >/dev/null || missing+=(nginx-light)
    command -v fastcgi-mono-server4 >/dev/null || missing+=(mono-fastcgi-server4)
    command -v pg_ctlcluster >/dev/null || missing+=(postgresql)
    command -v curl >/dev/null || missing+=(curl)
    if [ ${#missing[@]} -gt 0 ]; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
    fi
}

build() {
    dotnet build src/App.vbproj -nologo -v q
    npm ci --silent --no-audit --no-fund
    mkdir -p src/scripts src/jqueryui/css/cupertino
    cp node_modules/jquery/dist/jquery.min.js src/scripts/jquery-latest.min.js
    cp node_modules/jquery-ui/dist/jquery-ui.js src/scripts/jquery-ui-latest.js
    cp node_modules/jquery-ui/dist/jquery-ui.min.js src/scripts/jquery-ui-1.10.0.custom.min.js
    cp node_modules/jquery-ui/dist/themes/base/jquery-ui.min.css src/jqueryui/css/cupertino/jquery-ui-1.10.0.custom.css
    cp -r node_modules/jquery-ui/dist/themes/base/images src/jqueryui/css/cupertino/
}

database() {
    local cluster
    cluster=$(pg_lsclusters -h | head -n 1 | awk '{print $1, $2}')
    pg_ctlcluster $cluster start 2>/dev/null || true
    psql_admin() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -qtA "$@"; }
    [ "$(psql_admin -c "SELECT 1 FROM pg_roles WHERE rolname = 'bloodbank'")" = 1 ] ||
        psql_admin -c "CREATE ROLE bloodbank LOGIN PASSWORD 'bloodbank'"
    if [ "$(psql_admin -c "SELECT 1 FROM pg_database WHERE datname = 'bloodbank'")" != 1 ]; then
        psql_admin -c "CREATE DATABASE bloodbank OWNER bloodbank"
        PGPASSWORD=bloodbank psql -h 127.0.0.1 -U bloodbank -d bloodbank -v ON_ERROR_STOP=1 -q -f db/schema.sql
    fi
}

start() {
    install
    build
    database
    stop
    mkdir -p "$RUN"
    PATH="$ROOT/stubs:$PATH" setsid nohup fastcgi-mono-server4 /applications=/:"$ROOT/src/" \
        /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
    echo $! >"$RUN/fastcgi.pid"
    cat >"$RUN/nginx.conf" <<EOF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN; fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
    client_body_buffer_size 4m;
    fastcgi_buffering off;
    charset utf-8;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/src;
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
        }
    }
}
EOF
    nginx -c "$RUN/nginx.conf"
    local url="http://127.0.0.1:$PORT/EnterWholeBloodBagSeperation.aspx?processcode=&bagno=&LoadingForEditing=&EditVal="
    for _ in $(seq 120); do
        curl -sf -o /dev/null "$url" && { echo "site started: http://127.0.0.1:$PORT/"; return 0; }
        sleep 1
    done
    echo "the site did not start; see $RUN/fastcgi.log" >&2
    return 1
}

stop() {
    local pids
    pids=$(cat "$RUN"/*.pid 2>/dev/null || true)
    [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
    [ -f "$RUN/fastcgi.pid" ] && kill -- -"$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
    for pid in $pids; do
        while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done  # until it has ended and freed its port
    done
    rm -f "$RUN/nginx.pid" "$RUN/fastcgi.pid"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test) start && dotnet test tests/App.Tests.vbproj -nologo ;;
    *) echo "usage: $0 start|test|stop" >&2; exit 2 ;;
esac
