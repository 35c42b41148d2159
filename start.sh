#!/bin/bash
# Builds the site and starts it on http://127.0.0.1:8080/yubikey.aspx: nginx, signing users in with
# basic auth, in front of Mono's FastCGI server, and the Yubico validation stand-in on 127.0.0.1:8081.
# The store is a copy of src/App_Data/store.xml in RUN_DIR (a new scratch folder unless set).
set -e
cd "$(dirname "$0")"
dotnet build -nologo -v q src/App.vbproj
dotnet build -nologo -v q stubs/YubicoValidation/YubicoValidation.vbproj
RUN_DIR=${RUN_DIR:-$(mktemp -d)}
mkdir -p "$RUN_DIR"
chmod 755 "$RUN_DIR"
cp src/App_Data/store.xml "$RUN_DIR/store.xml"
export STORE_FILE=$RUN_DIR/store.xml PATH=$PWD/stubs:$PATH
printf 'totp:{PLAIN}secret\nhotp:{PLAIN}secret\nyubico:{PLAIN}secret\n' > "$RUN_DIR/users"
cat > "$RUN_DIR/nginx.conf" <<CONF
daemon off;
pid $RUN_DIR/nginx.pid;
error_log $RUN_DIR/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN_DIR;
    fastcgi_temp_path $RUN_DIR;
    server {
        listen 127.0.0.1:8080;
        root $PWD/src;
        auth_basic "Sign in";
        auth_basic_user_file $RUN_DIR/users;
        location / {
            fastcgi_pass 127.0.0.1:9000;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
setting() { sed -n "s:.*<$1>\(.*\)</$1>.*:\1:p" "$STORE_FILE"; }
pids=()
trap 'kill "${pids[@]}" 2>/dev/null' EXIT
trap 'exit 1' INT TERM
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 & pids+=($!)
mono stubs/YubicoValidation/bin/YubicoValidation.exe "$(setting YubicoClientID)" "$(setting YubicoSecretKey)" & pids+=($!)
nginx -c "$RUN_DIR/nginx.conf" & pids+=($!)
echo "Serving http://127.0.0.1:8080/yubikey.aspx (store: $STORE_FILE)"
wait
