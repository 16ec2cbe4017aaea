#!/bin/bash
# Builds the site and serves it on http://127.0.0.1:PORT/ (8080 by default) until stopped, through
# nginx and Mono's FastCGI server. SITE is the folder served (src by default); its database
# App_Data/polst.db is made from App_Data/polst.sql when missing.
set -e
cd "$(dirname "$0")"
port=${1:-8080}
site=$(readlink -f "${2:-src}")
dotnet build src/App.vbproj -nologo -v q
run=$(mktemp -d)
mkdir -p "$site/App_Data/mail"
[ -f "$site/App_Data/polst.db" ] || sqlite3 "$site/App_Data/polst.db" < "$site/App_Data/polst.sql"
cat > "$run/nginx.conf" <<CONF
daemon off; user root; pid $run/nginx.pid; error_log $run/error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $site;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass unix:$run/fastcgi.sock;
        }
    }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"; exit' EXIT INT TERM
cd "$site"
PATH="$OLDPWD/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$site" /socket=unix:"$run/fastcgi.sock" &
nginx -p "$run" -c "$run/nginx.conf" -e "$run/error.log" &
echo "Serving http://127.0.0.1:$port/Apps/SearchRegistrants.aspx"
wait
