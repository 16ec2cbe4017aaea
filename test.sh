#!/bin/bash
# Builds the site and its tests, serves a copy of the site with a fresh database on a free port,
# runs the tests against it, and stops it.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v q
site=$(mktemp -d)
cp -r src/. "$site"
rm -rf "$site/App_Data/polst.db" "$site/App_Data/mail"
port=$(python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
./start.sh "$port" "$site" > "$site.log" 2>&1 &
trap 'kill $!; rm -rf "$site" "$site.log"' EXIT
for i in $(seq 120); do curl -sf -o /dev/null "http://127.0.0.1:$port/Apps/Forms/PolstFormView.aspx?pid=1" && break; sleep 1; done
SITE_URL="http://127.0.0.1:$port/" SITE_DIR="$site" dotnet test tests
