#!/usr/bin/env bash
# Starts the SQL Server stand-in: a throwaway PostgreSQL cluster (Debian's postgresql), a database made from
# src/Schema.sql and any further .sql files given, and the stand-in on 127.0.0.1:$STANDIN_PORT (1433 by default).
# Run again, it stops the earlier one and starts afresh.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${STANDIN_PORT:-1433}
pgport=${STANDIN_PG_PORT:-5433}
state=/tmp/sqlserver-standin
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
as=()
[ "$(id -u)" = 0 ] && as=(runuser -u postgres --)
[ -f "$state/standin.pid" ] && kill "$(cat "$state/standin.pid")" 2>/dev/null || true
[ -d "$state/pg" ] && "${as[@]}" "$pgbin/pg_ctl" -D "$state/pg" -m immediate stop >/dev/null 2>&1 || true
rm -rf "$state" && mkdir -p "$state/pg"
[ "$(id -u)" = 0 ] && chown postgres "$state/pg"
"${as[@]}" "$pgbin/initdb" -D "$state/pg" -A trust -U postgres >/dev/null
"${as[@]}" "$pgbin/pg_ctl" -D "$state/pg" -l "$state/pg/log" -w \
  -o "-p $pgport -k $state/pg -c listen_addresses=127.0.0.1" start >/dev/null
psql() { command psql -h 127.0.0.1 -p "$pgport" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }
psql -c "CREATE DATABASE sentproducto"
psql -d sentproducto -c "ALTER DATABASE sentproducto SET datestyle = 'ISO, DMY'" -f "$here/tsql.sql"
export STANDIN_POSTGRES="Host=127.0.0.1;Port=$pgport;Username=postgres;Database=sentproducto"
dotnet build "$here/SqlServerStandIn" -o "$here/SqlServerStandIn/bin/standin" -nologo -v q >/dev/null
standin="$here/SqlServerStandIn/bin/standin/SqlServerStandIn.dll"
dotnet "$standin" --load "$here/../src/Schema.sql" "$@"
STANDIN_PORT=$port nohup dotnet "$standin" >"$state/standin.log" 2>&1 &
echo $! >"$state/standin.pid"
for _ in $(seq 100); do
  (echo >"/dev/tcp/127.0.0.1/$port") 2>/dev/null && { echo "SQL Server stand-in on 127.0.0.1:$port"; exit 0; }
  sleep 0.2
done
echo "the stand-in did not start: $state/standin.log" >&2
exit 1
