#!/bin/bash
# Starts the program with the stand-ins from stubs/ (the Optima company DEMO and the ERLI shop API).
cd "$(dirname "$0")"
source stubs/srodowisko.sh
echo "Parametry -> API ERLI: klucz API = $ERLI_KLUCZ, Adres API = $ERLI_ADRES"
if [ -n "$DISPLAY" ]; then PRZED=""; else PRZED="xvfb-run -a"; fi
$PRZED mono src/bin/Release/net48/JKImportROERLI.exe "$@"
