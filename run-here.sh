#!/bin/bash
# Starts the agent on this machine beside the home gateway stand-in, on loopback only, with the
# sound stand-in, under Xvfb and a small window manager when there is no display. The gateway's
# console takes the commands "invite NUMBER", "cancel", "bye" and "ack". Arguments go to the agent.
set -e
cd "$(dirname "$0")"
dotnet build -c Release -v q -nologo src/TinyCTIAgent.vbproj
dotnet build -c Release -v q -nologo stubs/Gateway/Gateway.vbproj
mkdir -p run
cp -r src/bin/Release/net48/. run/
sed -i 's#<value>192.168.1.1</value>#<value>127.0.0.1</value>#' run/Tiny_CTI_Agent.exe.config
# Mono names a process after its runtime's file, so the runtime runs here under the program's
# name: the double-start guard and the stop find the program's processes by that name.
runtime=$(readlink -f "$(command -v mono)")
ln -f "$runtime" run/Tiny_CTI_Agent 2>/dev/null || cp "$runtime" run/Tiny_CTI_Agent
if [ -z "$DISPLAY" ]; then
    export DISPLAY=:99
    Xvfb :99 -screen 0 1280x800x24 & sleep 1
    jwm & sleep 1
fi
export MONO_IOMAP=all ALSA_CONFIG_PATH="$PWD/stubs/asound.conf"
# The double-start guard counts an ended copy that is not yet reaped, and would refuse the copy
# that the hourly restart starts. So the shell runs as init of a process namespace of its own, and
# reaps every ended copy at once while it waits for the gateway.
exec unshare -n -p -f --mount-proc sh -c 'ip link set lo up
(sleep 2; cd run && exec ./Tiny_CTI_Agent Tiny_CTI_Agent.exe "$@") &
mono stubs/Gateway/bin/Release/net48/Gateway.exe; true' sh "$@"
