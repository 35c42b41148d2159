#!/bin/bash
# Builds the site, starts it as start.sh does on a scratch copy of the store, and runs the tests
# against it; then ends the site.
set -e
cd "$(dirname "$0")"
export RUN_DIR=$(mktemp -d)
./start.sh > "$RUN_DIR/site.log" 2>&1 &
site=$!
trap 'kill $site' EXIT
until curl -sf -o /dev/null -u totp:secret http://127.0.0.1:8080/yubikey.aspx; do
    kill -0 $site 2>/dev/null || { cat "$RUN_DIR/site.log"; exit 1; }
    sleep 1
done
STORE_FILE=$RUN_DIR/store.xml dotnet test tests/SiteTests
