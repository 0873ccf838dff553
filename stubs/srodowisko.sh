# Sourced by test.sh and start.sh: installs what is missing (Debian packages), builds, and
# starts the stand-ins: PostgreSQL with the Optima company DEMO (stubs/Optima/schema.sql, port
# 55432, data source file stubs/Optima/odbc.ini, data in /tmp/jk_optima_pg) and the ERLI shop API (stubs/ERLI, port 18089).
set -e
KORZEN=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
PAKIETY=""
command -v mono >/dev/null && [ -e /usr/lib/mono/4.5/System.Windows.Forms.dll ] || PAKIETY="$PAKIETY mono-devel"
command -v xvfb-run >/dev/null || PAKIETY="$PAKIETY xvfb xauth"
command -v odbcinst >/dev/null || PAKIETY="$PAKIETY unixodbc"
ls /usr/lib/*/odbc/psqlodbcw.so >/dev/null 2>&1 || PAKIETY="$PAKIETY odbc-postgresql"
ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1 || PAKIETY="$PAKIETY postgresql"
locale -a 2>/dev/null | grep -qi '^pl_PL.utf8$' || PAKIETY="$PAKIETY locales"
if [ -n "$PAKIETY" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $PAKIETY >/dev/null
fi
if ! locale -a | grep -qi '^pl_PL.utf8$'; then
  sed -i 's/^# *pl_PL.UTF-8/pl_PL.UTF-8/' /etc/locale.gen && locale-gen >/dev/null
fi

for PROJEKT in src/JKImportROERLI.vbproj stubs/ERLI/ERLI.vbproj ${PROJEKTY_DODATKOWE:-}; do
  dotnet build "$KORZEN/$PROJEKT" -c Release -nologo -v q -clp:ErrorsOnly
done
export LANG=pl_PL.UTF-8 ODBCINI="$KORZEN/stubs/Optima/odbc.ini" MONO_IOMAP=all

PG=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
PGDANE=/tmp/jk_optima_pg
uruchom_pg() {
  runuser -u postgres -- "$PG/pg_ctl" -D "$PGDANE" -w -l "$PGDANE/log" \
    -o "-p 55432 -k /tmp -c listen_addresses=localhost" start >/dev/null
}
# The tests (BAZA_OD_NOWA=1) start from the seed data; the start command keeps what earlier runs wrote.
if [ -n "${BAZA_OD_NOWA:-}" ] || [ ! -f "$PGDANE/PG_VERSION" ]; then
  [ -f "$PGDANE/postmaster.pid" ] && runuser -u postgres -- "$PG/pg_ctl" -D "$PGDANE" -m fast stop >/dev/null || true
  rm -rf "$PGDANE" && mkdir -p "$PGDANE" && chown postgres "$PGDANE"
  runuser -u postgres -- "$PG/initdb" -D "$PGDANE" -A trust -U postgres -E UTF8 --locale=C.UTF-8 >/dev/null
  uruchom_pg
  psql -q -h localhost -p 55432 -U postgres -c "CREATE DATABASE demo"
  psql -q -h localhost -p 55432 -U postgres -d demo -v ON_ERROR_STOP=1 -f "$KORZEN/stubs/Optima/schema.sql"
else
  runuser -u postgres -- "$PG/pg_ctl" -D "$PGDANE" status >/dev/null || uruchom_pg
fi

pkill -f "ERLI.exe 18089" || true
mono "$KORZEN/stubs/ERLI/bin/Release/net48/ERLI.exe" 18089 "$KORZEN/stubs/ERLI/dane.json" > /tmp/jk_erli.log 2>&1 &
for i in $(seq 50); do grep -q listening /tmp/jk_erli.log && break; sleep 0.2; done
export ERLI_ADRES=http://127.0.0.1:18089/svc/shop-api/ ERLI_KLUCZ=test-klucz-erli
