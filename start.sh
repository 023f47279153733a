#!/usr/bin/env bash
# Builds and starts the tide program under Mono, the device OS stand-in beside it (under xvfb-run
# when there is no DISPLAY).
set -e
here="$(cd "$(dirname "$0")" && pwd)"
[ -n "$DISPLAY" ] || exec xvfb-run -a -s "-screen 0 1024x768x24" bash "$0" "$@"
bash "$here/install.sh" >/dev/null
dotnet build "$here/all.slnx" -nologo -v q >/dev/null
cd "$here/001_Dbasic/src/bin/Debug/net48"
MONO_IOMAP=all mono shio.exe "$@"
