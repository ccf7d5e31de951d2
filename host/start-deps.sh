#!/usr/bin/env bash
# Starts what the sites and the tests reach, each only when its port on 127.0.0.1 is free:
# the SQL Server stand-in (14330), stubs/Services (18080) and the mail receiver (2525).
# Usage: host/start-deps.sh <run folder>   (data, records, logs and pids go there)
set -euo pipefail
cd "$(dirname "$0")/.."
run=$(mkdir -p "$1" && cd "$1" && pwd)
libre() { ! (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
# iniciar NAME PORT COMMAND...: starts COMMAND in the background and waits until PORT answers.
iniciar() {
  local nombre=$1 puerto=$2
  shift 2
  libre "$puerto" || return 0
  nohup "$@" > "$run/$nombre.log" 2>&1 &
  echo $! > "$run/$nombre.pid"
  until ! libre "$puerto"; do
    kill -0 "$(cat "$run/$nombre.pid")" 2>/dev/null || { cat "$run/$nombre.log"; exit 1; }
    sleep 0.2
  done
}
if libre 14330; then dotnet build stubs/SqlServer/SqlServer.csproj --nologo -v q -clp:ErrorsOnly; fi
iniciar sqlserver 14330 dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 004_dataBase/sql tests/dataBase.Tests/sql "$run/sql"
if libre 18080; then dotnet build stubs/Services/Services.csproj --nologo -v q -clp:ErrorsOnly; fi
iniciar services 18080 dotnet stubs/Services/bin/Debug/net10.0/Services.dll 18080 "$run/records"
# The sites' blacklist API login (Web.config UsuarioApi|ContrasenaApi), once, in the blacklist's users.
api() { sed -n "s/.*key=\"$2\" value=\"\([^\"]*\)\".*/\1/p" "$1/Web.config"; }
for sitio in 002_cfdWebRecepcionJalrovan 007_cfdWebRecepcionDoc; do
  par="$(api $sitio UsuarioApi)|$(api $sitio ContrasenaApi)"
  grep -qxF "$par" "$run/records/listanegra-usuarios.txt" 2>/dev/null || echo "$par" >> "$run/records/listanegra-usuarios.txt"
done
iniciar correo 2525 python3 -m smtpd -n -c DebuggingServer 127.0.0.1:2525
