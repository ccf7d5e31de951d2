#!/usr/bin/env bash
# Encrypts a connection string in the form that a site's desencriptar reads (AES-256-CBC, PKCS7,
# Base64), with the key literal and IV of that site's VB file and desencriptar's own key steps.
# Usage: host/cadena.sh <file.vb holding desencriptar> "<connection string>"
set -euo pipefail
src=$1
clave=$(grep -m1 -E '(encryptionKey|Dim key As String) = "' "$src" | sed 's/.*= "\(.*\)".*/\1/' | tr -d ' ' | sed 's/CFDWeb//g' | tr 'AEIOaeio' '43104310')
clave=$(printf '%-32s' "$clave" | tr ' ' '$')
iv=$(grep -m1 'toByteArray("' "$src" | sed 's/.*toByteArray("\(.*\)").*/\1/' | tr -d '-')
printf '%s' "$2" | openssl enc -aes-256-cbc -K "$(printf '%s' "$clave" | od -An -tx1 | tr -d ' \n')" -iv "$iv" -base64 -A
echo
