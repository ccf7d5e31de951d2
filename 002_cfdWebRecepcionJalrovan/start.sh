#!/usr/bin/env bash
# Inicia el sitio 002 en http://127.0.0.1:8082/src/Start.aspx con lo que necesita: compila el sitio e
# inicia, si sus puertos estan libres, el sustituto de SQL Server, stubs/Services y el receptor de
# correo (host/start-deps.sh, en /tmp/cfdi-servicios). Carpetas de trabajo en /tmp/cfdWebRecepcionJalrovan.
set -euo pipefail
cd "$(dirname "$0")/.."
run=/tmp/cfdWebRecepcionJalrovan
mkdir -p $run/temporal $run/descarga $run/logs
dotnet build -nologo -v q -clp:ErrorsOnly 002_cfdWebRecepcionJalrovan/src/cfdWebRecepcionJalrovan.vbproj
cp -r 005_CfdiEltavo/Catalogos 002_cfdWebRecepcionJalrovan/
host/start-deps.sh /tmp/cfdi-servicios
# Las rutas relativas de Web.config (reportes, esquemas) son relativas a la raiz del sitio.
cd 002_cfdWebRecepcionJalrovan
../host/start-site.sh . 8082 9082 $run/sitio src/Start.aspx
