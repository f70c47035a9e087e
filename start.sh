#!/usr/bin/env bash
# Starts the program on 127.0.0.1: the SQL Server stand-in (stubs/SqlServer) on a fresh database made
# from db/schema.sql and db/data.sql, fastcgi-mono-server4 with the application folder web/, and nginx
# in front of it; builds first when a source is newer than its build; prints the start page's address.
#   bash start.sh          start, then stay until Ctrl-C, which stops what it started
#   bash start.sh start    start and return; the processes keep running
#   bash start.sh stop     stop the processes a start left running (their pids are in run/pids/)
# Ports: SQL = the one in web/web.config (SqlDbConnStr); HTTP_PORT (default 8031), FCGI_PORT (default 9031).
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=$ROOT/run
HTTP_PORT=${HTTP_PORT:-8031}
FCGI_PORT=${FCGI_PORT:-9031}
SQL_PORT=$(sed -n 's/.*Data Source=127\.0\.0\.1,\([0-9]*\).*/\1/p' web/web.config)
SQL_DLL=stubs/SqlServer/bin/Release/net10.0/SqlServer.dll
ADDRESS=http://127.0.0.1:$HTTP_PORT/Default.aspx

# pid file name -> a word of the process's command line (a reused pid is left alone)
declare -A WHAT=([sql]=SqlServer.dll [fcgi]=fastcgi-mono-server4 [nginx]=nginx)

alive() {
    local pid
    pid=$(cat "$RUN/pids/$1.pid" 2>/dev/null) && tr '\0' ' ' 2>/dev/null < "/proc/$pid/cmdline" | grep -q "${WHAT[$1]}"
}

# true when no thread of process $1 runs any more (a zombie waiting to be reaped holds no port)
gone() { ! cat /proc/"$1"/task/*/stat 2>/dev/null | grep -qv '^[0-9]* (.*) [ZX]'; }

stop() {
    local name pid
    for name in nginx fcgi sql; do
        if alive $name; then
            pid=$(cat "$RUN/pids/$name.pid")
            kill "$pid" 2>/dev/null || true
            for _ in $(seq 50); do gone "$pid" && break; sleep 0.2; done
            gone "$pid" || kill -9 "$pid" 2>/dev/null || true
        fi
        rm -f "$RUN/pids/$name.pid"
    done
}

port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

# waits until $2 (a pid) answers on port $1 or dies; $3 names its log
wait_port() {
    for _ in $(seq 300); do
        port_open "$1" && return 0
        kill -0 "$2" 2>/dev/null || break
        sleep 0.2
    done
    echo "start.sh: nothing answers on 127.0.0.1:$1; see $3" >&2
    stop
    exit 1
}

# true when $1 is missing or a source under the other arguments is newer
stale() {
    local out=$1; shift
    [ ! -f "$out" ] || [ -n "$(find "$@" \( -name bin -o -name obj \) -prune -o -newer "$out" \( -name '*.vb' -o -name '*.vbproj' -o -name '*.targets' \) -print -quit)" ]
}

case "${1:-run}" in
    stop) stop; exit 0 ;;
    start|run) ;;
    *) echo "usage: bash start.sh [start|stop]" >&2; exit 2 ;;
esac

for name in sql fcgi nginx; do
    if alive $name; then echo "start.sh: already running (bash start.sh stop ends it)" >&2; exit 1; fi
done
for port in "$SQL_PORT" "$FCGI_PORT" "$HTTP_PORT"; do
    if port_open "$port"; then echo "start.sh: 127.0.0.1:$port is in use" >&2; exit 1; fi
done

if stale web/bin/UIActProdApplyWeb.dll web lib stubs/ComponentArt stubs/FlowWebService Directory.Build.targets; then
    dotnet build web/UI.ActProdApply.Web/UIActProdApplyWeb.vbproj --nologo -v q
fi
if stale "$SQL_DLL" stubs/SqlServer; then
    dotnet build stubs/SqlServer -c Release --nologo -v q
fi

mkdir -p "$RUN/pids" "$RUN/nginx"
rm -f "$RUN/FlowWebServicePosts.txt"

dotnet "$SQL_DLL" "$SQL_PORT" db/schema.sql db/data.sql < /dev/null > "$RUN/sql.log" 2>&1 &
echo $! > "$RUN/pids/sql.pid"
for _ in $(seq 300); do
    grep -q "listening on 127.0.0.1:$SQL_PORT" "$RUN/sql.log" && break
    kill -0 "$(cat "$RUN/pids/sql.pid")" 2>/dev/null || break
    sleep 0.2
done
wait_port "$SQL_PORT" "$(cat "$RUN/pids/sql.pid")" "$RUN/sql.log"

MONO_IOMAP=all fastcgi-mono-server4 "/applications=/:$ROOT/web" "/socket=tcp:127.0.0.1:$FCGI_PORT" < /dev/null > "$RUN/fcgi.log" 2>&1 &
echo $! > "$RUN/pids/fcgi.pid"
wait_port "$FCGI_PORT" $! "$RUN/fcgi.log"

cat > "$RUN/nginx/nginx.conf" <<EOF
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
$([ "$(id -u)" = 0 ] && echo "user root;")
events { worker_connections 256; }
http {
    include /etc/nginx/mime.types;
    access_log off;
    client_max_body_size 20m;
    client_body_temp_path $RUN/nginx/body;
    fastcgi_temp_path $RUN/nginx/fastcgi;
    proxy_temp_path $RUN/nginx/proxy;
    uwsgi_temp_path $RUN/nginx/uwsgi;
    scgi_temp_path $RUN/nginx/scgi;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        root $ROOT/web;
        location = / { return 302 /Default.aspx; }
        location ~* \.(css|js|gif|png|jpg|ico)$ { }
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_read_timeout 300s;
        }
    }
}
EOF
nginx -p "$RUN/nginx" -e "$RUN/nginx/error.log" -c "$RUN/nginx/nginx.conf" -g 'daemon off;' < /dev/null > "$RUN/nginx/out.log" 2>&1 &
echo $! > "$RUN/pids/nginx.pid"
wait_port "$HTTP_PORT" $! "$RUN/nginx/error.log"

# the first request compiles the page: do it now, so that the address answers at once
exec 3<>"/dev/tcp/127.0.0.1/$HTTP_PORT"
printf 'GET /Default.aspx HTTP/1.0\r\nHost: 127.0.0.1\r\n\r\n' >&3
read -r -t 300 status <&3 || true
exec 3<&-
echo "start page: $ADDRESS   (${status%$'\r'})"

if [ "${1:-run}" = run ]; then
    trap 'stop; exit 0' INT TERM
    echo "Ctrl-C stops it."
    wait || true
    stop
fi
