#!/usr/bin/env bash
# Builds and starts UI.AdminVerify.Web on loopback: the SQL Server stand-in (schema on a new database file),
# fastcgi-mono-server4 (stubs/ first on its PATH, for vbnc) and nginx. Ctrl-C stops all three.
# DB=<file> picks the database file (default src/App_Data/AdminVerify.db).
set -e
here=$(cd "$(dirname "$0")" && pwd)
db=${DB:-$here/src/App_Data/AdminVerify.db}
run=$(mktemp -d)
dotnet build "$here/src/UIAdminVerifyWeb.vbproj" -nologo -v q
dotnet build "$here/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT INT TERM
dotnet "$here/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" 14330 "$db" "$here/src/App_Data/Schema.sql" &
PATH="$here/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:9070 > "$run/fastcgi.log" 2>&1 &
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    server {
        listen 127.0.0.1:8070;
        root $here/src;
        location / {
            fastcgi_pass 127.0.0.1:9070;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
nginx -c "$run/nginx.conf" -g 'daemon off;' &
echo "Sign in at http://127.0.0.1:8070/SignIn.axd"
wait
