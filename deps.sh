#!/bin/bash
# Installs what the build, the run and the tests need on this machine (Debian with the dotnet SDK).
need=()
for pair in mono:mono-devel xvfb-run:xvfb trayer:trayer xdotool:xdotool ip:iproute2 openssl:openssl gcc:gcc; do
  command -v "${pair%%:*}" >/dev/null || need+=("${pair#*:}")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}" || exit 1
fi
