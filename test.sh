#!/usr/bin/env bash
# Builds the solution, starts what the tests need (pcscd with the virtual reader, an X screen),
# runs the tests under Mono and stops what it started. The tests start the stand-in programs of
# stubs/ (card, remote services, WebCoreHost) themselves and stop them.
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build WelroVo.sln -nologo -v q
started=()
trap 'kill "${started[@]}" 2>/dev/null || true' EXIT
if ! pgrep -x pcscd >/dev/null; then
  pcscd -f >/dev/null 2>&1 & started+=($!)
fi
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1024x768x24 >/dev/null 2>&1 & started+=($!)
  export DISPLAY=:97
fi
sleep 1
dotnet test WelroVo.sln --no-build "$@"
