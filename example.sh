#!/usr/bin/env bash
# Builds and runs the device libraries' example (dzHW/example) in its output folder, the device
# OS stand-in beside it and the serial modem-line stand-in preloaded; under xvfb-run when there is no
# DISPLAY. No arguments lists the commands.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
[ -n "$DISPLAY" ] || exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"
bash "$here/install.sh" >/dev/null
dotnet build "$here/dzHW/example/Example.vbproj" -nologo -v q >/dev/null
cd "$here/dzHW/example/bin/Debug/net48"
LD_PRELOAD="$PWD/libptymodem.so" mono Example.exe "$@"
