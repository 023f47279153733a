#!/usr/bin/env bash
# Installs what is missing, builds everything and runs all the tests under Mono (under xvfb-run
# when there is no DISPLAY); ends with the line "N passed, N failed".
set -e
cd "$(dirname "$0")"
if [ -z "$DISPLAY" ]; then
  bash install.sh
  exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" bash "$0" "$@"
fi
bash install.sh
dotnet build all.slnx -nologo -v q
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0; rc=0
for dll in dzHW/Tests/bin/Debug/net48/LibTests.dll Dbasic/Tests/bin/Debug/net48/ProgramTests.dll; do
  log=$(mktemp)
  # A half-hour time zone, so the program's zone setting is checked where minutes count. The tests
  # run in the runner's own AppDomain: unloading one of their own after them can deadlock Mono when
  # a timer fires meanwhile.
  (cd "$(dirname "$dll")" && TZ=Asia/Kolkata LD_PRELOAD="$PWD/libptymodem.so" MONO_IOMAP=all timeout 1200 mono "$runner" "$(basename "$dll")" -parallel none -noshadow -noappdomain) 2>&1 | tee "$log" || rc=1
  sum=$(grep -E "Total: [0-9]+" "$log" | tail -n 1)
  [ -n "$sum" ] || { rc=1; sum="Total: 0, Errors: 1, Failed: 0, Skipped: 0"; }
  total=$(echo "$sum" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  bad=$(echo "$sum" | sed -E 's/.*Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3/')
  set -- $bad
  passed=$((passed + total - $1 - $2 - $3)); failed=$((failed + $1 + $2))
  rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$rc" -eq 0 ]
