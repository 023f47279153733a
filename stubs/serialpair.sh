#!/usr/bin/env bash
# Stand-in for a serial device: a null-modem pair of ptys made by socat in the current folder, COM<N>
# (the program's end; Mono opens a port name relative to the working folder) and gps<N> (the device's
# end). With a position, the GPS stand-in (./gps, built beside the example) writes its sentences into
# gps<N> once the program has had two seconds to open its end, and the pair is taken down when it has
# written them; without, the pair stays until this script is stopped.
# Usage: serialpair.sh N [LATITUDE LONGITUDE [YYYY-MM-DDTHH:MM:SS [COUNT]]]
n=$1; shift
socat pty,raw,echo=0,link="COM$n" pty,raw,echo=0,link="gps$n" &
pair=$!
trap 'kill $pair 2>/dev/null' EXIT
for i in $(seq 50); do [ -e "gps$n" ] && break; sleep 0.1; done
if [ $# -gt 0 ]; then
  sleep 2
  ./gps "gps$n" "$@"
  sleep 1
else
  wait $pair
fi
