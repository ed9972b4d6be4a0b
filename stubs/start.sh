#!/bin/bash
# Starts the program with the given arguments against the stand-in Exchange server of
# stubs/ExchangeServer, on the port of argument 1, for the demo account CORP\bob, password secret.
# Its certificate, its own HOME (where Mono trusts the certificate) and the mailbox lie in stubs/run.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/stubs/run
export HOME=$run/home
mkdir -p "$HOME" "$run/mailbox"
for project in src stubs/ExchangeServer; do dotnet build -v q -nologo "$root/$project" >/dev/null; done
if [ ! -f "$run/localhost.pvk" ]; then
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=localhost \
        -addext subjectAltName=DNS:localhost -keyout "$run/localhost.key" -out "$run/localhost.cer" 2>/dev/null
    openssl rsa -in "$run/localhost.key" -outform PVK -pvk-none -out "$run/localhost.pvk" 2>/dev/null
    cert-sync --user "$run/localhost.cer" >/dev/null
fi
mono "$root/stubs/ExchangeServer/bin/Debug/net48/ExchangeServer.exe" "${1##*:}" 'CORP\bob' secret \
    "$run/mailbox" "$run/localhost.cer" "$run/localhost.pvk" &
trap "kill $!" EXIT
sleep 2
export MONO_IOMAP=all
launcher="xvfb-run -a"
[ -n "$DISPLAY" ] && launcher=
$launcher mono "$root/src/bin/Debug/net48/PNEmailExchangeForm.exe" "$@"
echo "Postfach: $run/mailbox"
