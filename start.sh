#!/bin/bash
# Starts the program with the stand-ins from stubs/ (the Optima company DEMO and the ERLI shop API).
cd "$(dirname "$0")"
source stubs/srodowisko.sh
trap 'pkill -f "ERLI.exe 18089"' EXIT
# A user who has no settings yet gets the address of the ERLI stand-in; the key is entered in Parametry.
REJESTR="$HOME/.mono/registry/CurrentUser/software/jkimportroerli"
if [ ! -f "$REJESTR/values.xml" ]; then
  mkdir -p "$REJESTR"
  printf '<values>\n<value name="Adres API" type="string">%s</value>\n</values>\n' "$ERLI_ADRES" > "$REJESTR/values.xml"
fi
echo "Parametry -> API ERLI: klucz API = $ERLI_KLUCZ, Adres API = $ERLI_ADRES"
if [ -n "$DISPLAY" ]; then PRZED=""; else PRZED="xvfb-run -a"; fi
$PRZED mono src/bin/Release/net48/JKImportROERLI.exe "$@"
