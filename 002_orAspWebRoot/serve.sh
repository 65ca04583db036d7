#!/usr/bin/env bash
# Builds orAspWebRoot and serves it on 127.0.0.1:PORT (default 8080): Mono's FastCGI ASP.NET host
# runs the application from src/ (its working directory, which Web.config's paths are relative to),
# and nginx passes every request to it. Ctrl-C stops both.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${1:-8080}"
fcgi_port=$((port + 1))
dotnet build "$here/src" -v q -nologo
run="$(mktemp -d)"
mkdir -p "$run/logs"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/logs/error.log;
events {}
http {
    access_log $run/logs/access.log;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:$port;
        root $here/src;
        location / {
            index Default.aspx;
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:$fcgi_port;
        }
    }
}
CONF
cd "$here/src"
fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:$fcgi_port &
fcgi=$!
trap 'kill $fcgi 2>/dev/null; rm -rf "$run"' EXIT
nginx -c "$run/nginx.conf"
