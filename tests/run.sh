#!/bin/bash
# Installs what is missing, builds, and runs all tests: on loopback only (a private network
# namespace), under Xvfb with the jwm window manager, with the sound device's stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
packages="mono-runtime libmono-system-windows-forms4.0-cil libmono-i18n-cjk4.0-cil mono-devel xvfb jwm fonts-ipafont-gothic xdotool iproute2 imagemagick faketime"
missing=$(for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
dotnet build -nologo -v q tests/TinyCTIAgent.Tests/TinyCTIAgent.Tests.vbproj
export DISPLAY=:97 MONO_IOMAP=all ALSA_CONFIG_PATH="$PWD/stubs/asound.conf" DOTNET_CLI_TELEMETRY_OPTOUT=1
Xvfb "$DISPLAY" -screen 0 1280x800x24 >/dev/null 2>&1 &
xvfb=$!
sleep 1
jwm >/dev/null 2>&1 &
wm=$!
trap 'kill $wm $xvfb 2>/dev/null' EXIT
sleep 1
unshare -n sh -c 'ip link set lo up && dotnet test --no-build -nologo tests/TinyCTIAgent.Tests/TinyCTIAgent.Tests.vbproj'
