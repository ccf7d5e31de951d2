#!/usr/bin/env bash
# Inicia el sitio 002 en http://127.0.0.1:8082/src/Start.aspx con lo que necesita (host/start-site.sh).
exec "$(dirname "$0")/../host/start-site.sh" 002_cfdWebRecepcionJalrovan 8082 9082
