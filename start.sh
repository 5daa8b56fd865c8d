#!/bin/bash
# Serves the whole program on 127.0.0.1: one FastCGI server (Mono) with the four web parts and the stand-in host service (stubs/), nginx in front.
#   bash start.sh        build, then start;   bash start.sh stop   stop it.
# PORT (default 8080) is nginx's port, FCGI_PORT (default 9000) the FastCGI server's, RUN (default run/) the folder of its pids and logs.
set -e
cd "$(dirname "$0")"
ROOT=$PWD RUN=${RUN:-$PWD/run} PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000}
stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
  [ -f "$RUN/fastcgi.pid" ] && kill "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || true
  rm -f "$RUN/nginx.pid" "$RUN/fastcgi.pid"
}
if [ "$1" = stop ]; then stop; exit 0; fi
stop
dotnet build Enterprise.sln -nologo -v:q
mkdir -p "$RUN/tmp"
# The host's own config: a finalizer that throws (Mono's OleDb does) must not end the server.
# A copy, not a link: Mono reads the config beside the file a link points at.
cp -fL /usr/lib/mono/4.5/fastcgi-mono-server4.exe "$RUN/fastcgi-mono-server4.exe"
cat > "$RUN/fastcgi-mono-server4.exe.config" <<XML
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <dllmap dll="fpm_helper" target="libfpm_helper.so"/>
  <runtime><legacyUnhandledExceptionPolicy enabled="1"/></runtime>
</configuration>
XML
cat > "$RUN/nginx.conf" <<CONF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log $RUN/nginx-access.log;
  client_body_temp_path $RUN/tmp; fastcgi_temp_path $RUN/tmp; proxy_temp_path $RUN/tmp;
  uwsgi_temp_path $RUN/tmp; scgi_temp_path $RUN/tmp;
  client_max_body_size 50m;
  # Each application's own folder, where Mono looks for a folder's default page (/ReportCenter/ -> Default.aspx).
  map \$uri \$script_file {
    ~^/ReportCenter(?<path>/.*) "$ROOT/006_ValreLio/src\$path";
    ~^/Admin(?<path>/.*) "$ROOT/003_WebSuiteAdmin/src\$path";
    ~^/API(?<path>/.*) "$ROOT/001_BQWCFAPI/src\$path";
    ~^/HostService(?<path>/.*) "$ROOT/stubs\$path";
    default "$ROOT/005_WebSuite/src\$uri";
  }
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/005_WebSuite/src;
    # The log-in page is default.aspx; the session checks send to Default.aspx, which Mono finds only once the other was built.
    rewrite ^/Default\.aspx\$ /default.aspx;
    location / {
      include /etc/nginx/fastcgi_params;
      # Mono's redirects (a folder asked for without its /) are built on HTTP_HOST: keep the port in it.
      fastcgi_param HTTP_HOST \$host:\$server_port;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$script_file;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
export MONO_IOMAP=all
# ASP.NET shadow-copies bin/ assemblies without the native stand-in beside them: let dlopen find it here.
export LD_LIBRARY_PATH=$ROOT/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
nohup mono "$RUN/fastcgi-mono-server4.exe" \
  /applications=/:$ROOT/005_WebSuite/src,/ReportCenter:$ROOT/006_ValreLio/src,/Admin:$ROOT/003_WebSuiteAdmin/src,/API:$ROOT/001_BQWCFAPI/src,/HostService:$ROOT/stubs \
  /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -c "$RUN/nginx.conf"
echo "serving http://127.0.0.1:$PORT/ (ReportCenter, Admin, API, HostService below it); stop with: bash start.sh stop"
