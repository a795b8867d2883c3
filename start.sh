#!/usr/bin/env bash
# Builds the web service and starts it: the SQL Server stand-in on 127.0.0.1:14330, Mono's
# FastCGI host on 127.0.0.1:9000 and nginx on http://127.0.0.1:8080/PCSWebServices.asmx.
# Runs in the foreground until interrupted, then stops what it started.
#   PCS_DATA  data folder of the SQL Server stand-in (default ./data; a new one gets src/Database/*.sql)
set -euo pipefail
top=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all
run="${PCS_RUN:-/tmp/pcswebservice}"
mkdir -p "$run"
[ "${PCS_SKIP_BUILD:-}" = 1 ] || dotnet build "$top/PCSWebService.slnx" -nologo -v q

pids=()
db=""
stop() { for p in "${pids[@]}" $db; do kill "$p" 2>/dev/null || true; done; wait 2>/dev/null || true; }
trap stop EXIT INT TERM

db=$("$top/stubs/SqlServer/run.sh" "${PCS_DATA:-$top/data}" 14330 "$run/sqlserver.log")

# The service writes label data and the product synchronisation's status log to fixed Windows
# paths, which Mono (MONO_IOMAP) takes as paths under its current directory; it matches the drive
# "c:" or "C:" by its exact case, so one is a link to the other. Labels print through
# stubs/bartender (CONFIG ServerBartenderPath).
mkdir -p "$run/c:/program files/valtatia pty ltd/plant control system" "$run/c:/Web Service Log"
ln -sfnT c: "$run/C:"
export BARTENDER_PRINT_LOG="${BARTENDER_PRINT_LOG:-$run/bartender-print.log}"
(cd "$run" && exec fastcgi-mono-server4 /applications=/:"$top/src" /socket=tcp:127.0.0.1:9000) > "$run/fastcgi.log" 2>&1 &
pids+=($!)

cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi;
  scgi_temp_path $run/scgi;
  server {
    listen 127.0.0.1:8080;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      root $top/src;
      fastcgi_pass 127.0.0.1:9000;
    }
  }
}
CONF
nginx -c "$run/nginx.conf" &
pids+=($!)
echo "PCS web service: http://127.0.0.1:8080/PCSWebServices.asmx"
wait -n "${pids[@]}"
