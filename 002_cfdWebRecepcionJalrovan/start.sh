#!/usr/bin/env bash
# Inicia el sitio 002 en http://127.0.0.1:8082/src/Start.aspx con lo que necesita: compila el sitio y,
# si sus puertos estan libres, inicia el sustituto de SQL Server (14330), stubs/Services (18080) y el
# receptor de correo (2525). Carpetas de trabajo y registros en /tmp/cfdWebRecepcionJalrovan.
set -euo pipefail
cd "$(dirname "$0")/.."
run=/tmp/cfdWebRecepcionJalrovan
mkdir -p $run/temporal $run/descarga $run/logs $run/esquemas $run/estilos
libre() { ! (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
dotnet build -nologo -v q -clp:ErrorsOnly 002_cfdWebRecepcionJalrovan/src/cfdWebRecepcionJalrovan.vbproj
if libre 14330; then
  dotnet build -nologo -v q -clp:ErrorsOnly stubs/SqlServer/SqlServer.csproj
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 004_dataBase/sql $run/sql > $run/sqlserver.log 2>&1 &
fi
if libre 18080; then
  dotnet build -nologo -v q -clp:ErrorsOnly stubs/Services/Services.csproj
  nohup dotnet stubs/Services/bin/Debug/net10.0/Services.dll 18080 $run/records > $run/services.log 2>&1 &
fi
if libre 2525; then
  nohup python3 -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > $run/correo.log 2>&1 &
fi
# Las rutas relativas de Web.config (reportes) son relativas a la raiz del sitio.
cd 002_cfdWebRecepcionJalrovan
MONO_IOMAP=all ../host/start-site.sh . 8082 9082 $run/sitio
