#!/usr/bin/env bash
# Starts Azurite (npm package azurite, the Azure Storage emulator; a stand-in for Azure Blob Storage, not
# Azure) on 127.0.0.1:${AZURITE_PORT:-10000}, keeping blobs in ${AZURITE_LOCATION:-/tmp/azurite}, creates the
# container ${AZURITE_CONTAINER:-welvavex} and prints the "containerUrl?sas" string that 001 TAzureBlobStorage
# takes (026 reads it from the payroll parameter Cadena_Conexion_AzureBlobStorage). The SAS is an account SAS
# signed with the emulator's published development key (devstoreaccount1).
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${AZURITE_PORT:-10000}"
location="${AZURITE_LOCATION:-/tmp/azurite}"
container="${AZURITE_CONTAINER:-welvavex}"
mkdir -p "$location"

[ -x "$here/node_modules/.bin/azurite-blob" ] || npm install --prefix "$here" --no-package-lock --no-audit --no-fund --loglevel=error >/dev/null
# the emulator this script started last time
if [ -f "$location/azurite.pid" ] && kill -0 "$(cat "$location/azurite.pid")" 2>/dev/null; then
  kill "$(cat "$location/azurite.pid")"
  while kill -0 "$(cat "$location/azurite.pid")" 2>/dev/null; do sleep 0.1; done
fi
setsid nohup "$here/node_modules/.bin/azurite-blob" --blobHost 127.0.0.1 --blobPort "$port" --location "$location" \
  --skipApiVersionCheck >"$location/azurite.log" 2>&1 </dev/null &
echo $! >"$location/azurite.pid"
for i in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
(exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { cat "$location/azurite.log"; exit 1; }

account=devstoreaccount1
key="Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
sv=2019-02-02 ss=b srt=sco sp=rwdlac se=2099-12-31T00:00:00Z
hexkey="$(printf '%s' "$key" | base64 -d | od -An -v -tx1 | tr -d ' \n')"
sig="$(printf '%s\n%s\n%s\n%s\n\n%s\n\n\n%s\n' "$account" "$sp" "$ss" "$srt" "$se" "$sv" \
  | openssl dgst -sha256 -mac HMAC -macopt "hexkey:$hexkey" -binary | base64 -w0)"
sas="sv=$sv&ss=$ss&srt=$srt&sp=$sp&se=$(printf '%s' "$se" | sed 's/:/%3A/g')&sig=$(printf '%s' "$sig" | sed 's/+/%2B/g; s#/#%2F#g; s/=/%3D/g')"
url="http://127.0.0.1:$port/$account/$container"
code="$(curl -s -o /dev/null -w '%{http_code}' -X PUT -H 'x-ms-version: 2019-02-02' -H 'Content-Length: 0' "$url?restype=container&$sas")"
[ "$code" = 201 ] || [ "$code" = 409 ] || { echo "container $container: HTTP $code" >&2; exit 1; }
echo "$url?$sas"
