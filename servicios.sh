#!/usr/bin/env bash
# Starts what the program and the tests need on this machine: PostgreSQL behind the SQL Server
# stand-in (127.0.0.1:14330), the SMTP server (127.0.0.1:8025, into $TRABAJO/maildir) and the
# e-invoice service stand-in (127.0.0.1:8085, documents from $TRABAJO/documentos.json).
# With --nueva the database is made again from BaseDatos/Esquema.sql and BaseDatos/Datos.sql.
set -eu
cd "$(dirname "$0")"
TRABAJO=${TRABAJO:-/tmp/facturacion}
PG="Host=127.0.0.1;Username=integrador;Password=integrador;Database=facturacion"
STANDIN="dotnet stubs/SqlServerStandIn/bin/SqlServerStandIn.dll"
mkdir -p "$TRABAJO/maildir/cur" "$TRABAJO/maildir/new" "$TRABAJO/maildir/tmp"
[ -f "$TRABAJO/documentos.json" ] || echo '{}' > "$TRABAJO/documentos.json"

pg_ctlcluster 15 main start >/dev/null 2>&1 || true
psql_pg() { su postgres -c "psql -qtAc \"$1\""; }
[ "$(psql_pg "SELECT 1 FROM pg_roles WHERE rolname = 'integrador'")" = 1 ] ||
  psql_pg "CREATE ROLE integrador LOGIN SUPERUSER PASSWORD 'integrador'"
if [ "${1:-}" = --nueva ]; then
  pkill -f SqlServerStandIn.dll || true
  psql_pg "DROP DATABASE IF EXISTS facturacion"
fi
if [ "$(psql_pg "SELECT 1 FROM pg_database WHERE datname = 'facturacion'")" != 1 ]; then
  psql_pg "CREATE DATABASE facturacion OWNER integrador"
  $STANDIN --pg "$PG" --run BaseDatos/Esquema.sql BaseDatos/Datos.sql
fi

pgrep -f SqlServerStandIn.dll >/dev/null ||
  nohup $STANDIN --port 14330 --pg "$PG" > "$TRABAJO/standin.log" 2>&1 &
pgrep -f "aiosmtpd -n" >/dev/null ||
  nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:8025 -c aiosmtpd.handlers.Mailbox "$TRABAJO/maildir" > "$TRABAJO/smtp.log" 2>&1 &
pgrep -f "servicio.py" >/dev/null ||
  nohup /usr/bin/python3 stubs/ServicioFacturaStandIn/servicio.py --port 8085 --documentos "$TRABAJO/documentos.json" > "$TRABAJO/servicio.log" 2>&1 &
for puerto in 14330 8025 8085; do
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$puerto) 2>/dev/null && break; sleep 0.2; done
done
