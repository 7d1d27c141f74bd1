#!/bin/bash
# Starts the stand-in servers, builds NetServer and its tests and runs them under Mono (through Xvfb
# when there is no display). Closes with the line "N passed, N failed".
cd "$(dirname "$0")/.." || exit 1
rm -f /tmp/netserver-test.esito
bash stubs/avvia_server.sh || { echo "0 passed, 1 failed" | tee /tmp/netserver-test.esito; exit 1; }
dotnet build tests/NetServer.Tests -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed" | tee /tmp/netserver-test.esito; exit 1; }
PACCHETTI=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER="$PACCHETTI/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
if [ -n "$DISPLAY" ]; then AVVIO=""; else AVVIO="xvfb-run -a"; fi
$AVVIO mono "$RUNNER" tests/NetServer.Tests/bin/Debug/net48/NetServer.Tests.dll -noshadow "$@" | tee /tmp/netserver-test.log
RIGA=$(grep -E "Total: [0-9]+" /tmp/netserver-test.log | tail -1)
TOTALE=$(echo "$RIGA" | sed -E 's/.*Total: ([0-9]+).*/\1/')
FALLITI=$(echo "$RIGA" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
ERRORI=$(echo "$RIGA" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
SALTATI=$(echo "$RIGA" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
[ -z "$RIGA" ] && { echo "0 passed, 1 failed" | tee /tmp/netserver-test.esito; exit 1; }
echo "$((TOTALE - FALLITI - SALTATI)) passed, $((FALLITI + ERRORI)) failed" | tee /tmp/netserver-test.esito
[ "$((FALLITI + ERRORI))" -eq 0 ]
