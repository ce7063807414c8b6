#!/usr/bin/env bash
# Builds the page, makes the sample database and directory when missing, and serves the site on
# http://127.0.0.1:$PORT (default 8080) through nginx and fastcgi-mono-server4 until stopped
# (Ctrl+C or a TERM signal), which ends only the two processes it started.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
run=$root/.run
mkdir -p "$run" "$root/src/App_Data"
dotnet build "$root/src/App.vbproj" -nologo -v q
[ -f "$root/src/App_Data/portal.db" ] ||
  sqlite3 "$root/src/App_Data/portal.db" ".read $root/db/schema.sql" ".read $root/db/sample.sql"
[ -f "$root/src/App_Data/directory.ldif" ] || cp "$root/stubs/DirectoryServices/sample.ldif" "$root/src/App_Data/directory.ldif"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:$port;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME $root/src\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((port + 1));
    }
  }
}
CONF
export PATH="$root/stubs:$PATH" MONO_IOMAP=all
fastcgi-mono-server4 /applications=/admin/passwordresetportal/securitygroups/:"$root/src" \
  /socket=tcp:127.0.0.1:$((port + 1)) > "$run/mono.log" 2>&1 &
mono_pid=$!
nginx -c "$run/nginx.conf" &
nginx_pid=$!
trap 'kill $nginx_pid $mono_pid 2>/dev/null; wait' INT TERM EXIT
echo "Serving http://127.0.0.1:$port/admin/passwordresetportal/securitygroups/default.aspx"
wait
