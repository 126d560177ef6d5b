#!/usr/bin/env bash
# Starts PostgreSQL, loads database/ into a fresh database and starts the stand-ins of SQL Server
# (TDS on 127.0.0.1:$SQL_PORT) and of the web services (HTTP on 127.0.0.1:$WS_PORT).
# Settings: MELRILIX_DB (melrilix), SQL_PORT (14333), WS_PORT (18080).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
root=$(dirname "$here")
db=${MELRILIX_DB:-melrilix}
sql_port=${SQL_PORT:-14333}
ws_port=${WS_PORT:-18080}
run="$here/run/$db"
mkdir -p "$run"

pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
su postgres -c "psql -qAt -v ON_ERROR_STOP=1" <<SQL
select 'create role melrilix login password ''melrilix''' where not exists (select from pg_roles where rolname = 'melrilix') \gexec
drop database if exists "$db" with (force);
create database "$db" owner melrilix;
SQL
for f in "$root"/database/*.sql; do
  PGPASSWORD=melrilix psql -q -h 127.0.0.1 -U melrilix -d "$db" -v ON_ERROR_STOP=1 -f "$f" >/dev/null
done

pg="Host=127.0.0.1;Port=5432;Username=melrilix;Password=melrilix;Database=$db"
start() { # name port args...
  local name=$1 port=$2; shift 2
  pkill -f "$name.dll $port " && sleep 1 || true
  dotnet build "$here/$name/$name.vbproj" -c Release -o "$run/$name" -v q -nologo >/dev/null
  nohup dotnet "$run/$name/$name.dll" "$port" "$@" >"$run/$name.log" 2>&1 &
  for _ in $(seq 1 100); do
    (exec 3<>/dev/tcp/127.0.0.1/"$port") 2>/dev/null && return 0
    sleep 0.2
  done
  echo "$name did not start; see $run/$name.log" >&2
  return 1
}
start SqlServer "$sql_port" "$pg"
start WebServices "$ws_port" "$pg" "$run/indexserver.log"
echo "PostgreSQL database $db, SQL Server stand-in on 127.0.0.1:$sql_port, web services on 127.0.0.1:$ws_port"
