#!/usr/bin/env bash
# Cifra una cadena de conexion en la forma que lee Funciones.desencriptar (AES-256-CBC, PKCS7, Base64),
# con la clave y el vector de src/Funciones.vb y la misma transformacion de la clave.
# Uso: 002_cfdWebRecepcionJalrovan/cadena.sh "Data Source=127.0.0.1,14330;Initial Catalog=CfdRecepcion;User ID=sa;Password=sa;"
set -euo pipefail
src=$(dirname "$0")/src/Funciones.vb
clave=$(grep -m1 'encryptionKey = "' "$src" | sed 's/.*encryptionKey = "\(.*\)".*/\1/' | tr -d ' ' | sed 's/CFDWeb//g' | tr 'AEIOaeio' '43104310')
clave=$(printf '%-32s' "$clave" | tr ' ' '$')
iv=$(grep -m1 'iv = toByteArray("' "$src" | sed 's/.*toByteArray("\(.*\)").*/\1/' | tr -d '-')
printf '%s' "$1" | openssl enc -aes-256-cbc -K "$(printf '%s' "$clave" | od -An -tx1 | tr -d ' \n')" -iv "$iv" -base64 -A
echo
