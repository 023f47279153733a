#!/usr/bin/env bash
# Builds and starts the tide program under Mono with its stand-ins: the device OS beside it, the tide
# server on 127.0.0.1 (port TIDE_PORT, default 8642) reached through http_proxy, and the browser on
# PATH. Under xvfb-run when there is no DISPLAY. The tide server stops when the program ends.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
[ -n "$DISPLAY" ] || exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"
bash "$here/install.sh" >/dev/null
dotnet build "$here/all.slnx" -nologo -v q >/dev/null
port="${TIDE_PORT:-8642}"
mono "$here/stubs/TideServer/bin/Debug/net48/TideServer.exe" "$port" &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
cd "$here/Dbasic/src/bin/Debug/net48"
PATH="$here/stubs/browser:$PATH" http_proxy="http://127.0.0.1:$port" MONO_IOMAP=all mono shio.exe "$@"
