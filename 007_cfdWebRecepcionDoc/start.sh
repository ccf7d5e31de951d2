#!/usr/bin/env bash
# Inicia el sitio 007 en http://127.0.0.1:8087/src/Start.aspx con lo que necesita: compila el sitio e
# inicia, si sus puertos estan libres, el sustituto de SQL Server, stubs/Services y el receptor de
# correo (host/start-deps.sh, en /tmp/cfdi-servicios). Carpetas de trabajo en /tmp/cfdWebRecepcionDoc.
set -euo pipefail
cd "$(dirname "$0")/.."
run=/tmp/cfdWebRecepcionDoc
mkdir -p $run/temporal $run/descarga $run/logs
dotnet build -nologo -v q -clp:ErrorsOnly 007_cfdWebRecepcionDoc/src/cfdWebRecepcionDoc.vbproj
cp -r 005_CfdiEltavo/Catalogos 007_cfdWebRecepcionDoc/
host/start-deps.sh /tmp/cfdi-servicios
# Las rutas relativas de Web.config (reportes, esquemas) son relativas a la raiz del sitio.
cd 007_cfdWebRecepcionDoc
../host/start-site.sh . 8087 9087 $run/sitio src/Start.aspx
