#!/usr/bin/env bash
# Starts the program (SQL Server stand-in, fastcgi-mono-server4, nginx on 127.0.0.1) and prints its URL;
# called again, it stops what it started.
set -eu
cd "$(dirname "$0")"
ROOT=$(pwd)
set -a   # the ports go to the programs' environment (web.config and tsBusinessLinks name %SQL_PORT%, %PARTNER_PORT%)
. ./settings.env
set +a
RUN="$ROOT/.run"
if [ -f "$RUN/pids" ]; then
    while read -r pid; do kill "$pid" 2>/dev/null || true; done < "$RUN/pids"
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
    rm -f "$RUN/pids"
    echo "stopped"
    exit 0
fi
mkdir -p "$RUN/data" "$RUN/mail"
dotnet build Enterprise.sln -v q -nologo >/dev/null
export MONO_IOMAP=all
: > "$RUN/pids"
if [ -f stubs/SqlServer/bin/SqlServer.exe ]; then
    mono stubs/SqlServer/bin/SqlServer.exe "$SQL_PORT" "$RUN/data" > "$RUN/sqlserver.log" 2>&1 &
    echo $! >> "$RUN/pids"
fi
if [ -f stubs/PartnerSystem/bin/PartnerSystem.exe ]; then
    mono stubs/PartnerSystem/bin/PartnerSystem.exe "$PARTNER_PORT" "$RUN/partner" > "$RUN/partner.log" 2>&1 &
    echo $! >> "$RUN/pids"
fi
fastcgi-mono-server4 /applications=/:"$ROOT/Web" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" > "$RUN/fastcgi.log" 2>&1 &
echo $! >> "$RUN/pids"
cat > "$RUN/nginx.conf" <<CONF
daemon on;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi;
    proxy_temp_path $RUN/proxy; uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $ROOT/Web;
        location = / { return 302 /default.aspx; }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf"
echo "http://127.0.0.1:$WEB_PORT/default.aspx"
