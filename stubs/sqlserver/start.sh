#!/usr/bin/env bash
# Stand-in for the store's SQL Server: starts Debian's PostgreSQL as the postgres user, its data in
# a folder this script owns (port 5433, socket in /tmp), creates the database "loja" from
# schema.sql when it is missing, then starts the TDS stand-in on 127.0.0.1:1433.
set -euo pipefail
cd "$(dirname "$0")"
DATA=${CLOUDSERVICE_PGDATA:-/tmp/cloudservice-pg}
PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
comoPg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if [ ! -f "$DATA/PG_VERSION" ]; then
  mkdir -p "$DATA"; [ "$(id -u)" = 0 ] && chown postgres "$DATA"
  comoPg "$PGBIN/initdb" -D "$DATA" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
fi
if ! comoPg "$PGBIN/pg_ctl" -D "$DATA" status >/dev/null 2>&1; then
  comoPg "$PGBIN/pg_ctl" -D "$DATA" -w -l "$DATA/log" -o "-p 5433 -k /tmp -c listen_addresses=''" start >/dev/null
fi
PSQL="$PGBIN/psql -h /tmp -p 5433 -U postgres -q -v ON_ERROR_STOP=1"
if ! $PSQL -tAc "SELECT 1 FROM pg_database WHERE datname='loja'" | grep -q 1; then
  $PSQL -c "CREATE DATABASE loja"
  $PSQL -d loja -f schema.sql >/dev/null
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  nohup dotnet bin/Release/SqlServerStub.dll >/tmp/cloudservice-sqlserver.log 2>&1 &
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
