#!/usr/bin/env bash
# Starts NFETaltatix the way its users run it on Windows: from its install folder (/TALTATIX),
# with its database (the SQL Server stand-in), the tax authority's services (the SEFAZ
# stand-in) and the company's certificate (a test certificate), in the pt-BR culture.
set -e
. "$(dirname "$0")/ambiente.sh"
PASTA="${PASTA:-/TALTATIX}"
PORTA_BANCO="${PORTA_BANCO:-14330}"
PORTA_SEFAZ="${PORTA_SEFAZ:-18080}"

trap 'kill $(jobs -p) 2>/dev/null' EXIT
compilar
preparar_certificado
preparar_pasta "$PASTA"
iniciar_banco "$PASTA" "$PORTA_BANCO" "$STUBS/dados.sql"
iniciar_sefaz "$PASTA" "$PORTA_SEFAZ"
iniciar_tela
cd "$PASTA"
# Through a copy of the runtime named after the program, so that its process bears the program's name.
cp -u "$(readlink -f "$(command -v mono)")" NFETaltatix
./NFETaltatix NFETaltatix.exe
