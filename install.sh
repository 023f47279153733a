#!/usr/bin/env bash
# Installs the Debian packages that the build, the tests and the start commands need, when missing.
set -e
pkgs="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libgdiplus xvfb xauth socat gcc libx11-dev tzdata"
missing=""
for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends $missing
fi
