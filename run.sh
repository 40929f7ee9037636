#!/usr/bin/env bash
# Builds, starts the Exchange stand-in with its seed mailboxes and serves the plug-in's site
# (assembled in .site/ from src/ and the portal stand-in's sign-in page) on 127.0.0.1:8080
# with nginx and mono-fastcgi-server4. Ctrl-C stops it all.
set -e
cd "$(dirname "$0")"
root=$PWD
dotnet build src/Exchange2007.vbproj -v q -nologo -clp:ErrorsOnly
dotnet build stubs/ExchangeServer/ExchangeServer.vbproj -v q -nologo -clp:ErrorsOnly

rm -rf .site && mkdir -p .site/bin .site/tmp
cp src/*.aspx src/web.config stubs/Host/SignIn.aspx .site/
cp -r src/exdavservice .site/
cp src/bin/*.dll .site/bin/
exchange_port=$(sed -n 's/.*key="ExchangeURL" value="http:\/\/127\.0\.0\.1:\([0-9]*\)".*/\1/p' src/web.config)

cat > .site/nginx.conf <<CONF
daemon off;
pid $root/.site/tmp/nginx.pid;
error_log stderr;
events {}
http {
    access_log off;
    client_body_temp_path $root/.site/tmp;
    fastcgi_temp_path $root/.site/tmp;
    server {
        listen 127.0.0.1:8080;
        root $root/.site;
        location ~ \.xslt\$ { }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF

trap 'kill $(jobs -p) 2>/dev/null; exit' INT TERM EXIT
mono stubs/ExchangeServer/bin/ExchangeServer.exe "$exchange_port" stubs/ExchangeServer/mailboxes.xml &
fastcgi-mono-server4 /applications=/:"$root/.site" /socket=tcp:127.0.0.1:9000 &
nginx -c "$root/.site/nginx.conf" &
echo "Open http://127.0.0.1:8080/SignIn.aspx and sign in as alice (password alice-pw)."
wait
