#!/usr/bin/env bash
# Runs every test of the solution under Mono. Starts on 127.0.0.1, on fresh data, what the tests
# reach: the SQL Server stand-in, stubs/Services and the mail receiver (host/start-deps.sh, all in
# /tmp/cfdi-servicios) and the two sites; stops them at the end.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
run=/tmp/cfdi-servicios
export SERVICES_RECORDS=$run/records
detener() {
  kill $(cat $run/*.pid /tmp/cfdWebRecepcionJalrovan/sitio/*.pid /tmp/cfdWebRecepcionDoc/sitio/*.pid 2>/dev/null) 2>/dev/null || true
}
trap detener EXIT
detener
rm -rf $run
host/start-deps.sh $run
002_cfdWebRecepcionJalrovan/start.sh
007_cfdWebRecepcionDoc/start.sh
dotnet test CfdiRecepcion.sln || { tail -n 50 $run/*.log; exit 1; }
