#!/usr/bin/env bash
# Inicia el sitio 007 en http://127.0.0.1:8087/src/Start.aspx con lo que necesita (host/start-site.sh).
exec "$(dirname "$0")/../host/start-site.sh" 007_cfdWebRecepcionDoc 8087 9087
