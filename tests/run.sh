#!/usr/bin/env bash
# The test command: builds the program and the stand-ins, makes the test certificate, gives the
# tests a display, and runs them (they start the stand-ins themselves, see Ambiente.vb).
set -e
cd "$(dirname "$0")/.."
. stubs/ambiente.sh
trap 'kill $(jobs -p) 2>/dev/null; pkill -f "[S]qlServer.exe 14331 "; pkill -f "[S]efaz.exe 18081 "' EXIT
compilar
preparar_certificado
iniciar_tela
rm -rf tests/TestResults
status=0
dotnet test tests/NFETaltatix.Tests/NFETaltatix.Tests.vbproj -nologo --results-directory tests/TestResults \
    --logger "trx;LogFileName=resultado.trx" "$@" || status=$?
contagem=$(grep -o '<Counters [^>]*>' tests/TestResults/resultado.trx 2>/dev/null || true)
passed=$(echo "$contagem" | sed -n 's/.* passed="\([0-9]*\)".*/\1/p')
failed=$(echo "$contagem" | sed -n 's/.* failed="\([0-9]*\)".*/\1/p')
echo "${passed:-0} passed, ${failed:-0} failed"
exit $status
