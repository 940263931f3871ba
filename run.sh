#!/usr/bin/env bash
# ./run.sh start: installs what is missing, builds the site and starts it with PostgreSQL, the FTP server and
#                 Mono behind nginx, all on 127.0.0.1, and prints the page's address.
# ./run.sh test:  the same, then runs the tests and stops what it started.
# ./run.sh stop:  stops what start started.
set -eu
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run PG=/usr/lib/postgresql/15/bin
PGPORT=54329 FCGI=9009 WEB=8088 FTP=2121
export MONO_IOMAP=all SITE_URL=http://127.0.0.1:$WEB/

stop() {
    [ -f "$RUN/nginx.pid" ] && nginx -c "$RUN/nginx.conf" -s stop 2>/dev/null || true
    for p in "$RUN"/*.pid; do [ -f "$p" ] && kill "$(cat "$p")" 2>/dev/null; rm -f "$p"; done
    [ -d "$RUN/pg" ] && runuser -u postgres -- "$PG/pg_ctl" -D "$RUN/pg" -m fast stop >/dev/null 2>&1 || true
}

start() {
    local need=""
    for c in mono:mono-complete fastcgi-mono-server4:mono-fastcgi-server4 nginx:nginx-light "$PG/initdb":postgresql \
             /usr/share/doc/python3-pyftpdlib:python3-pyftpdlib /usr/bin/chromium:chromium npm:npm; do
        command -v "${c%%:*}" >/dev/null || [ -e "${c%%:*}" ] || need="$need ${c#*:}"
    done
    [ -z "$need" ] || { apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need; }
    npm install --no-audit --no-fund --silent
    mkdir -p src/Scripts src/Documents/Temp src/Images src/App_Data "$RUN"
    cp node_modules/jquery/dist/jquery.min.js src/Scripts/
    cp stubs/Login.aspx src/Login.aspx
    dotnet build src/App.vbproj -v q -nologo
    stop
    local fresh=""
    if [ ! -f "$RUN/pg/PG_VERSION" ]; then
        mkdir -p "$RUN/pg" && chown postgres "$RUN/pg" && fresh=1
        runuser -u postgres -- "$PG/initdb" -D "$RUN/pg" -U postgres --auth=trust >/dev/null
    fi
    runuser -u postgres -- "$PG/pg_ctl" -D "$RUN/pg" -o "-p $PGPORT -k /tmp -c listen_addresses=127.0.0.1" -l "$RUN/pg/server.log" -w start >/dev/null
    if [ -n "$fresh" ]; then
        psql -h 127.0.0.1 -p $PGPORT -U postgres -qc "CREATE DATABASE cas"
        psql -h 127.0.0.1 -p $PGPORT -U postgres -d cas -q -v ON_ERROR_STOP=1 -f db/schema.sql
    fi
    /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p $FTP -w -d "$ROOT/src/Images" -u cas -P cas >"$RUN/ftp.log" 2>&1 &
    echo $! >"$RUN/ftp.pid"
    fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI >"$RUN/mono.log" 2>&1 &
    echo $! >"$RUN/mono.pid"
    cat >"$RUN/nginx.conf" <<CONF
user root;
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN;
    server {
        listen 127.0.0.1:$WEB;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI;
        }
    }
}
CONF
    nginx -c "$RUN/nginx.conf"
    for _ in $(seq 60); do curl -sfo /dev/null "${SITE_URL}Login.aspx" && break; sleep 1; done
    echo "Radiology Ordering Master: ${SITE_URL}EMR/RadiologyOrderingMaster.aspx"
}

case "${1:-}" in
    start) start ;;
    stop) stop ;;
    test) start; trap stop EXIT; dotnet test tests/App.Tests.vbproj -nologo ;;
    *) echo "usage: $0 start|test|stop" >&2; exit 2 ;;
esac
