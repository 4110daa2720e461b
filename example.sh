#!/usr/bin/env bash
# Builds and starts the example form, with the sound stand-in; under xvfb-run where there is no
# display.
set -eu
cd "$(dirname "$0")"
dotnet build examples/IXRORIO.Example -nologo -v q -clp:ErrorsOnly
export ALSA_CONFIG_PATH="$PWD/stubs/alsa/asound.conf"
run="mono examples/IXRORIO.Example/bin/Debug/net48/IXRORIO.Example.exe"
if [ -n "${DISPLAY:-}" ]; then $run; else xvfb-run -a -s "-screen 0 1280x900x24" $run; fi
