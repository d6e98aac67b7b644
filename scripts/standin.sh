#!/usr/bin/env bash
# Arranca y detiene un PostgreSQL desechable y el sustituto de SQL Server (stubs/SqlServerStandin)
# con sql/esquema.sql y sql/datos.sql cargados; "test" compila, arranca, corre las pruebas y detiene.
# uso: scripts/standin.sh start | stop | test
set -e
raiz=$(cd "$(dirname "$0")/.." && pwd)
dir=${STANDIN_DIR:-/tmp/sentventas-standin}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
pgport=${STANDIN_PGPORT:-54329}
export STANDIN_PORT=${STANDIN_PORT:-14330}
export STANDIN_PG="Host=127.0.0.1;Port=$pgport;Username=postgres"
como_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

case "$1" in
start)
  "$0" stop
  mkdir -p "$dir"
  [ "$(id -u)" = 0 ] && chown postgres "$dir"
  como_postgres "$pgbin/initdb" -D "$dir/datos" -A trust -U postgres >/dev/null
  como_postgres "$pgbin/pg_ctl" -D "$dir/datos" -o "-p $pgport -k $dir -c listen_addresses=127.0.0.1" -l "$dir/postgres.log" -w start >/dev/null
  dotnet build "$raiz/stubs/SqlServerStandin" -v q -nologo >/dev/null
  dotnet "$raiz/stubs/SqlServerStandin/bin/Debug/net10.0/SqlServerStandin.dll" "$raiz/sql/esquema.sql" "$raiz/sql/datos.sql" >"$dir/standin.log" 2>&1 &
  echo $! >"$dir/standin.pid"
  until grep -q "Sustituto de SQL Server en" "$dir/standin.log"; do
    kill -0 "$(cat "$dir/standin.pid")" 2>/dev/null || { cat "$dir/standin.log"; exit 1; }
    sleep 0.5
  done
  cat "$dir/standin.log" ;;
stop)
  [ -f "$dir/standin.pid" ] && kill "$(cat "$dir/standin.pid")" 2>/dev/null || true
  [ -d "$dir/datos" ] && como_postgres "$pgbin/pg_ctl" -D "$dir/datos" -m fast -w stop >/dev/null || true
  rm -rf "$dir" ;;
test)
  dotnet build "$raiz/SentVentas.sln" -nologo -v q
  "$0" start
  set +e
  LANG=es_PY.UTF-8 DOTNET_CLI_UI_LANGUAGE=en dotnet test "$raiz/tests/SentVentas.Tests" --no-build
  rc=$?
  "$0" stop
  exit $rc ;;
*) echo "uso: $0 start | stop | test"; exit 2 ;;
esac
