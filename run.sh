#!/usr/bin/env bash
# Runs Security on this machine's stand-ins (see README.md):
#   bash run.sh test      builds every project and runs the tests
#   bash run.sh start     starts the program
#   bash run.sh example   runs the example of the libraries' calls
# It installs Mono, Xvfb and PostgreSQL where missing, and starts PostgreSQL with the schema.
set -eu
cd "$(dirname "$0")"
export AD_DIRECTORY_FILE="${AD_DIRECTORY_FILE:-$PWD/stubs/DirectoryServices/sample-directory.txt}"
port=55432
export SECURITY_DB="Host=localhost;Port=$port;Username=postgres;Database=security"

missing=""
command -v mono >/dev/null || missing="mono-complete"
command -v xvfb-run >/dev/null || missing="$missing xvfb xauth"
ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1 || missing="$missing postgresql"
if [ -n "$missing" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi

# PostgreSQL in place of SQL Server, with the table UserPocoes.
pgbin=$(ls -d /usr/lib/postgresql/*/bin | tail -n 1)
pgdata="${TMPDIR:-/tmp}/security-pgdata"
as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
if ! "$pgbin/pg_isready" -q -h localhost -p $port; then
  [ -d "$pgdata" ] || as_postgres "$pgbin/initdb" -D "$pgdata" -U postgres --auth=trust >/dev/null
  # A server of an earlier run that is still shutting down holds the data directory: wait for it to end.
  as_postgres "$pgbin/pg_ctl" -D "$pgdata" -m fast -w stop >/dev/null 2>&1 || true
  as_postgres "$pgbin/pg_ctl" -D "$pgdata" -o "-p $port -k /tmp" -l "$pgdata.log" -w start >/dev/null
fi
sql() { PGOPTIONS=--client-min-messages=warning psql -q -h localhost -p $port -U postgres "$@"; }
[ -n "$(sql -tA -d postgres -c "SELECT 1 FROM pg_database WHERE datname = 'security'")" ] || sql -d postgres -c "CREATE DATABASE security"
sql -d security -f 002_EVMEDEX/src/UserPocoes.sql

xvfb() { if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a "$@"; fi; }
case "${1:-test}" in
  test) xvfb dotnet test ;;
  start)
    echo "Connection string: $SECURITY_DB"
    dotnet build -v q 001_My/src/App.vbproj
    xvfb mono 001_My/src/bin/Debug/net48/App.exe ;;
  example)
    dotnet build -v q example/Example.vbproj
    mono example/bin/Debug/net48/Example.exe ;;
esac
