#!/usr/bin/env bash
# Starts the services with the stand-ins, in the foreground until stopped (Ctrl+C):
# the SQL Server stand-in on 127.0.0.1:$TDS_PORT (it makes src/App_Data/erp.db from the schema when
# absent), fastcgi-mono-server4 with the site src/, and nginx on 127.0.0.1:$HTTP_PORT.
set -euo pipefail
cd "$(dirname "$0")"
HTTP_PORT=${HTTP_PORT:-18080}
TDS_PORT=14330   # the port of DefaultSQL and CylatiaSQL in src/Web.config
FCGI_PORT=${FCGI_PORT:-19000}
run=$PWD/.run
mkdir -p "$run"
dotnet build src/App.vbproj -nologo -v q -clp:ErrorsOnly
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -clp:ErrorsOnly -o "$run/sqlserver"
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT
mono "$run/sqlserver/SqlServer.exe" "$TDS_PORT" "$PWD/src/App_Data/erp.db" "$PWD/src/App_Data/schema.sql" &
fastcgi-mono-server4 --applications=/:"$PWD/src" --socket=tcp:127.0.0.1:"$FCGI_PORT" --loglevels=Error &
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi;
  scgi_temp_path $run/scgi;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $PWD/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
echo "Services on http://127.0.0.1:$HTTP_PORT/<Service>.asmx (e.g. /Shipments.asmx?wsdl)"
nginx -c "$run/nginx.conf"
