#!/usr/bin/env bash
# Starts the program: the WCF site of 007_ServiciosWCF under Mono (fastcgi-mono-server4 behind nginx) on
# 127.0.0.1, over the SQL Server stand-in with database/ applied; prints the address. Run it again to restart
# with a fresh database. Ports and the state folder can be moved with WELVAVEX_PORT, WELVAVEX_FASTCGI_PORT
# and WELVAVEX_STATE.
set -euo pipefail
cd "$(dirname "$0")"
root="$(pwd)"
port="${WELVAVEX_PORT:-8080}"
fastcgi="${WELVAVEX_FASTCGI_PORT:-9000}"
state="${WELVAVEX_STATE:-/tmp/welvavex-site}"
site="$root/007_ServiciosWCF/src"
mkdir -p "$state/tmp"

need=()
command -v mono >/dev/null 2>&1 || need+=(mono-devel)
command -v fastcgi-mono-server4 >/dev/null 2>&1 || need+=(mono-fastcgi-server4)
command -v nginx >/dev/null 2>&1 || need+=(nginx-light)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends "${need[@]}" >/dev/null
fi
export MONO_IOMAP=all

connection="$(stubs/SqlServer/start.sh | tail -1)"

# The site and the parts it runs on; its bin/ is the project's own output folder (OutputPath bin\), so no
# private build folder here.
env -u WELVAVEX_BUILD dotnet build 007_ServiciosWCF/src/ServiciosWCF.vbproj -nologo -v q

# Every system name TTransaction is given that My.Settings does not hold is read from
# HKLM\Software\CyvoDor\Config\<name> (Conexion, Tipo): the names are GalvoVel's members. Under
# fastcgi My.Settings comes empty (the reports' LDOPERACION went to the registry), so every name gets one.
export MONO_REGISTRY_PATH="$state/registry"
# Enlist=false: under Mono the site's operations run inside an ambient transaction that SqlClient would enlist each
# pooled connection in, keeping it open (and its locks) across requests.
value="$(printf '%s;Enlist=false' "$connection" | sed 's/&/\&amp;/g; s/</\&lt;/g')"
for name in $(sed -n '/^Public Enum GalvoVel/,/^End Enum/s/^ *\([A-Za-z_0-9]*\) = [0-9]*.*/\1/p' 010_WELVAVEXAccesoDatos/src/TTransaction.vb); do
  key="$MONO_REGISTRY_PATH/LocalMachine/software/cyvodor/config/$(echo "$name" | tr 'A-Z' 'a-z')"
  mkdir -p "$key"
  printf '<values><value name="Conexion" type="string">%s</value><value name="Tipo" type="string">MSSQL</value></values>\n' "$value" >"$key/values.xml"
done
# The synchronizer's connection (010 CrearObjetoConexion: HKLM\Software\CyvoDor\Sincronizador), through which the
# catalogs' delete log (011 TBitacoraSQL) writes.
key="$MONO_REGISTRY_PATH/LocalMachine/software/cyvodor/sincronizador"
mkdir -p "$key"
printf '<values><value name="Conexion" type="string">%s</value><value name="Tipo" type="string">MSSQL</value></values>\n' "$value" >"$key/values.xml"

# what this script started last time
for f in fastcgi.pid nginx.pid; do
  pid="$(cat "$state/$f" 2>/dev/null || true)"
  if [ -n "$pid" ] && kill -0 "$pid" 2>/dev/null; then
    kill "$pid"
    while kill -0 "$pid" 2>/dev/null; do sleep 0.1; done
  fi
done

setsid nohup fastcgi-mono-server4 "/applications=/:$site" "/socket=tcp:127.0.0.1:$fastcgi" >"$state/fastcgi.log" 2>&1 </dev/null &
echo $! >"$state/fastcgi.pid"

chmod 777 "$state/tmp"
cat >"$state/nginx.conf" <<EOF
worker_processes 1;
pid $state/nginx.pid;
error_log $state/nginx-error.log;
events { worker_connections 64; }
http {
  access_log $state/nginx-access.log;
  client_body_temp_path $state/tmp/body;
  fastcgi_temp_path $state/tmp/fastcgi;
  proxy_temp_path $state/tmp/proxy;
  uwsgi_temp_path $state/tmp/uwsgi;
  scgi_temp_path $state/tmp/scgi;
  client_max_body_size 100m;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_pass 127.0.0.1:$fastcgi;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_read_timeout 600s;
    }
  }
}
EOF
nginx -p "$state" -e "$state/nginx-error.log" -c "$state/nginx.conf"

address="http://127.0.0.1:$port/WCFSeguridad.svc"
for i in $(seq 120); do
  code="$(curl -s -o /dev/null -w '%{http_code}' "$address" || true)"
  case "$code" in 200|500) break ;; esac
  sleep 1
done
echo "$address"
