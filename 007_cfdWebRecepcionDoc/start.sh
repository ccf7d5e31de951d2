#!/usr/bin/env bash
# Inicia el sitio 007 en http://127.0.0.1:8087/src/Start.aspx con lo que necesita: compila el sitio y,
# si sus puertos estan libres, inicia el sustituto de SQL Server (14330), stubs/Services (18080) y el
# receptor de correo (2525). Carpetas de trabajo y registros en /tmp/cfdWebRecepcionDoc.
set -euo pipefail
cd "$(dirname "$0")/.."
run=/tmp/cfdWebRecepcionDoc
mkdir -p $run/temporal $run/descarga $run/logs $run/esquemas $run/estilos
libre() { ! (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
dotnet build -v q -nologo 007_cfdWebRecepcionDoc/src/cfdWebRecepcionDoc.vbproj
if libre 14330; then
  dotnet build -v q -nologo stubs/SqlServer/SqlServer.csproj
  nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 14330 004_dataBase/sql $run/sql > $run/sqlserver.log 2>&1 &
fi
if libre 18080; then
  dotnet build -v q -nologo stubs/Services/Services.csproj
  nohup dotnet stubs/Services/bin/Debug/net10.0/Services.dll 18080 $run/records > $run/services.log 2>&1 &
fi
if libre 2525; then
  nohup python3 -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > $run/correo.log 2>&1 &
fi
# Las rutas relativas de Web.config (reportes) son relativas a la raiz del sitio.
cd 007_cfdWebRecepcionDoc
if libre 8087; then
  MONO_IOMAP=all ../host/start-site.sh . 8087 9087 $run/sitio
fi
# La primera peticion compila la pagina; se espera a que Start.aspx responda.
for _ in $(seq 120); do
  curl -sf -o /dev/null http://127.0.0.1:8087/src/Start.aspx && exit 0
  sleep 1
done
echo "el sitio 007 no responde en el puerto 8087" >&2; exit 1
