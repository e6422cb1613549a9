#!/usr/bin/env bash
# Starts the SQL Server stand-in (a stand-in for SQL Server for runs and tests, not SQL Server; see Program.cs):
# Debian's PostgreSQL, a fresh database, the stand-in on 127.0.0.1:${SQLSTANDIN_PORT:-1433}, then database/*.sql
# applied in name order through the stand-in's rewriting. $SQLSTANDIN_CLUSTER names another PostgreSQL cluster. Run it again to start over with a clean database.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
root="$(cd "$here/../.." && pwd)"
port="${SQLSTANDIN_PORT:-1433}"
database="${SQLSTANDIN_DATABASE:-WELVAVEX}"
state="${SQLSTANDIN_STATE:-/tmp/sqlstandin}"
cluster="${SQLSTANDIN_CLUSTER:-main}"
mkdir -p "$state"

if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
version="$(ls /usr/lib/postgresql | sort -n | tail -1)"
pg_lsclusters -h | grep -q "^$version *$cluster " || pg_createcluster "$version" "$cluster" >/dev/null
pg_lsclusters -h | grep -q "^$version *$cluster .*online" || pg_ctlcluster "$version" "$cluster" start
pgport="$(pg_lsclusters -h | awk -v v="$version" -v c="$cluster" '$1 == v && $2 == c { print $3 }')"
psql() { su postgres -c "psql -p $pgport -qAt -v ON_ERROR_STOP=1 -c \"$1\"" ; }
for i in $(seq 50); do psql "SELECT 1" >/dev/null 2>&1 && break; sleep 0.2; done
psql "ALTER ROLE postgres PASSWORD 'postgres'"

# the stand-in this script started last time
if [ -f "$state/standin.pid" ] && kill -0 "$(cat "$state/standin.pid")" 2>/dev/null; then
  kill "$(cat "$state/standin.pid")"
  while kill -0 "$(cat "$state/standin.pid")" 2>/dev/null; do sleep 0.1; done
fi
db="$(echo "$database" | tr 'A-Z' 'a-z')"
psql "DROP DATABASE IF EXISTS $db WITH (FORCE)"
psql "CREATE DATABASE $db TEMPLATE template0 ENCODING 'UTF8' LOCALE 'C.UTF-8'"

dotnet build "$here/SqlServerStandIn.csproj" -c Release -o "$state/bin" -nologo -v q >"$state/build.log" || { cat "$state/build.log"; exit 1; }
export SQLSTANDIN_PORT="$port"
export SQLSTANDIN_PG="Host=127.0.0.1;Port=$pgport;Username=postgres;Password=postgres"
setsid nohup dotnet "$state/bin/SqlServerStandIn.dll" >"$state/standin.log" 2>&1 </dev/null &
echo $! >"$state/standin.pid"
for i in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
(exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { cat "$state/standin.log"; exit 1; }

# Name order is byte order, whatever the machine's locale: a script may alter tables of one before it.
export LC_ALL=C
scripts=("$root"/database/*.sql)
if [ -e "${scripts[0]}" ]; then
  dotnet "$state/bin/SqlServerStandIn.dll" apply "$database" "${scripts[@]}"
fi
echo "Data Source=127.0.0.1,$port;Initial Catalog=$database;User ID=sa;Password=StandIn1;Connect Timeout=5"
