#!/usr/bin/env bash
# ./start.sh          builds, starts the site and its stand-ins, and serves until Ctrl-C
# ./start.sh test     the same, runs the tests against it, then stops
# ./start.sh encrypt PASSWORD   prints the stored form of PASSWORD under src/web.config's key
set -e
cd "$(dirname "$0")"
if [ "$1" = encrypt ]; then
    key=$(grep -o 'AESKey" value="[^"]*' src/web.config | cut -d'"' -f3 | base64 -d | od -An -tx1 | tr -d ' \n')
    iv=$(mktemp); openssl rand 16 >"$iv"
    { cat "$iv"; printf %s "$2" | openssl enc -aes-256-cbc -K "$key" -iv "$(od -An -tx1 "$iv" | tr -d ' \n')"; } | base64 -w0
    echo; exit
fi
dotnet build src/App.vbproj -v q -nologo
dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 src/schema.sql stubs/data.sql &
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:9000 >"$run/fastcgi.log" 2>&1 &
cat >"$run/nginx.conf" <<CONF
daemon off; pid $run/nginx.pid; error_log $run/error.log; events {}
http {
    access_log off; client_body_temp_path $run; fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:8080;
        location / {
            root $PWD/src; include /etc/nginx/fastcgi_params; fastcgi_pass 127.0.0.1:9000;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO "";
        }
    }
}
CONF
nginx -c "$run/nginx.conf" &
for i in $(seq 90); do curl -sf -o /dev/null http://127.0.0.1:8080/ad.aspx && break; sleep 1; done
echo "Sign-in page: http://127.0.0.1:8080/ad.aspx"
if [ "$1" = test ]; then
    dotnet build tests/Tests.vbproj -v q -nologo
    mono tests/bin/Debug/net48/Tests.exe http://127.0.0.1:8080/ad.aspx
else
    wait
fi
