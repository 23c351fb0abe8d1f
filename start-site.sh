#!/usr/bin/env bash
# Serves site/ on fastcgi-mono-server4 behind nginx, at http://127.0.0.1:${PORT:-8080}/editor/system/license.aspx
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
SITE=$ROOT/site
RUN=$ROOT/run
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1))}
dotnet build "$ROOT/HelpersAutoprov"
mkdir -p "$SITE/bin" "$RUN/tmp" "$RUN/vbnc" "$RUN/C:/NinjaAutoprovAppData"
cp "$ROOT"/HelpersAutoprov/bin/Debug/net48/{HelpersAutoprov,NinjaTools}.dll "$SITE/bin/"

# Mono's ASP.NET compiles VB pages with vbnc, which Debian no longer ships: hand it to Roslyn's vbc.
SDK=$(dirname "$(readlink -f "$(command -v dotnet)")")/sdk/$(dotnet --version)
printf '#!/bin/sh\nexec dotnet %s/Roslyn/bincore/vbc.dll -sdkpath:/usr/lib/mono/4.5 "$@"\n' "$SDK" > "$RUN/vbnc/vbnc"
chmod +x "$RUN/vbnc/vbnc"

cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/tmp/body;
    fastcgi_temp_path $RUN/tmp/fastcgi;
    proxy_temp_path $RUN/tmp/proxy;
    scgi_temp_path $RUN/tmp/scgi;
    uwsgi_temp_path $RUN/tmp/uwsgi;
    server {
        listen 127.0.0.1:$PORT;
        root $SITE;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF

cd "$RUN"
trap 'kill $(jobs -p) 2>/dev/null' EXIT
PATH=$RUN/vbnc:$PATH MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$SITE"/ /socket=tcp:127.0.0.1:$FCGI_PORT &
nginx -p "$RUN" -e "$RUN/nginx-error.log" -c "$RUN/nginx.conf" &
echo "Serving http://127.0.0.1:$PORT/editor/system/license.aspx (Ctrl+C stops)"
wait
