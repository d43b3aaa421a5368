#!/bin/bash
# ./site.sh start   build, put the site together in ./site and serve it with its stand-ins at
#                   http://127.0.0.1:8080/ until Ctrl-C
# ./site.sh test    build, serve a fresh site in a temporary folder and run both test projects
set -euo pipefail
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=8080
PIDS=()

install() {
    local missing=()
    for pkg in mono-devel mono-fastcgi-server4 nginx python3-pyftpdlib curl; do
        dpkg -s "$pkg" >/dev/null 2>&1 || missing+=("$pkg")
    done
    if [ ${#missing[@]} -gt 0 ]; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${missing[@]}" >/dev/null
    fi
    # The code names its outside servers by host name: both are this machine.
    grep -q 'www.d2.cdnhost.example' /etc/hosts ||
        echo '127.0.0.1 www.d2.cdnhost.example files.m9.cdnhost.example' >> /etc/hosts
}

# assemble SITE [PAGES...]: the site root, with the given extra pages beside the program's own
assemble() {
    local site=$1; shift
    mkdir -p "$site/bin"
    cp "$ROOT"/002_AlroTix/src/{Global.asax,web.config,AlroTix.aspx} \
       "$ROOT"/001_CDNAPI/src/CDNAPI/*.aspx "$ROOT"/001_CDNAPI/src/LordaRo/*.aspx "$@" "$site/"
    cp "$ROOT"/002_AlroTix/src/bin/Release/net48/*.dll "$site/bin/"
}

# serve SITE RUN SITES_FILE FTP_FOLDER
serve() {
    local site=$1 run=$2
    mkdir -p "$run"
    /usr/bin/python3 "$ROOT/stubs/management.py" "$3" 80 >"$run/management.log" 2>&1 & PIDS+=($!)
    /usr/bin/python3 "$ROOT/stubs/ftp.py" "$4" 21 >"$run/ftp.log" 2>&1 & PIDS+=($!)
    PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 --applications="/:$site" \
        --socket="unix:$run/fastcgi.sock" >"$run/mono.log" 2>&1 & PIDS+=($!)
    cat >"$run/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx.log;
daemon off;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$PORT;
        root $site;
        location / {
            fastcgi_pass unix:$run/fastcgi.sock;
            fastcgi_param QUERY_STRING \$query_string;
            fastcgi_param REQUEST_METHOD \$request_method;
            fastcgi_param CONTENT_TYPE \$content_type;
            fastcgi_param CONTENT_LENGTH \$content_length;
            fastcgi_param REQUEST_URI \$request_uri;
            fastcgi_param DOCUMENT_ROOT \$document_root;
            fastcgi_param SERVER_PROTOCOL \$server_protocol;
            fastcgi_param REMOTE_ADDR \$remote_addr;
            fastcgi_param REMOTE_PORT \$remote_port;
            fastcgi_param SERVER_ADDR \$server_addr;
            fastcgi_param SERVER_PORT \$server_port;
            fastcgi_param SERVER_NAME \$host;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_NAME \$fastcgi_script_name;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    nginx -e "$run/nginx.log" -c "$run/nginx.conf" & PIDS+=($!)
    for _ in $(seq 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/ApiPage.aspx" && return 0
        sleep 1
    done
    echo "the site did not start; see $run" >&2
    return 1
}

stop() {
    [ ${#PIDS[@]} -eq 0 ] || kill "${PIDS[@]}" 2>/dev/null || true
    wait 2>/dev/null || true
}
trap stop EXIT
trap 'exit 1' INT TERM

install
dotnet build "$ROOT/002_AlroTix/src/AlroTix.vbproj" -c Release -nologo -v q -clp:ErrorsOnly
case "${1:-}" in
start)
    assemble "$ROOT/site"
    serve "$ROOT/site" "$ROOT/.run" "$ROOT/stubs/sites.tsv" "$ROOT/stubs/update"
    echo "serving http://127.0.0.1:$PORT/ from $ROOT/site; Ctrl-C stops it"
    wait
    ;;
test)
    TMP=$(mktemp -d)
    trap 'stop; rm -rf "$TMP"' EXIT
    assemble "$TMP/site" "$ROOT"/001_CDNAPI/tests/site/*.aspx
    mkdir "$TMP/ftp"
    head -1 "$ROOT/stubs/sites.tsv" >"$TMP/sites.tsv"
    serve "$TMP/site" "$TMP/run" "$TMP/sites.tsv" "$TMP/ftp"
    export CDN_SITE_URL="http://127.0.0.1:$PORT" CDN_SITE_DIR="$TMP/site" \
           CDN_SITES_FILE="$TMP/sites.tsv" CDN_FTP_DIR="$TMP/ftp"
    status=0
    dotnet test "$ROOT/001_CDNAPI/tests" -nologo || status=1
    dotnet test "$ROOT/002_AlroTix/tests" -nologo || status=1
    exit $status
    ;;
*)
    echo "usage: $0 start|test" >&2
    exit 2
    ;;
esac
