#!/usr/bin/env bash
# Builds and runs one example, core or datareader, with pcscd, the stand-in card and the remote
# services (on 127.0.0.1:8789, seeded with examples/commands.json), then stops them.
set -eu
cd "$(dirname "$0")/.."
dotnet build WelroVo.sln -nologo -v q >/dev/null
export MONO_IOMAP=all
state=$(mktemp -d); started=()
trap 'kill "${started[@]}" 2>/dev/null || true; rm -rf "$state"' EXIT
if ! pgrep -x pcscd >/dev/null; then pcscd -f >/dev/null 2>&1 & started+=($!); sleep 1; fi
bash stubs/card/make-card.sh "$state"
cp examples/commands.json "$state"
mono stubs/card/bin/Debug/net48/TaxCoreCard.exe 1234 "$state/certificate.der" "$state/taxcore.key" & started+=($!)
mono stubs/RemoteServices/bin/Debug/net48/RemoteServices.exe 8789 "$state" & started+=($!)
sleep 2
case "$1" in
  core)
    token=$(curl -s http://127.0.0.1:8789/api/v3/sdc/token | sed 's/.*"token":"\([^"]*\)".*/\1/')
    mono examples/CoreExample/bin/Debug/net48/CoreExample.exe 1234 http://127.0.0.1:8789/ "$token" ;;
  datareader)
    mono examples/DataReaderExample/bin/Debug/net48/DataReaderExample.exe 1234 http://127.0.0.1:8789/updater/ ;;
esac
