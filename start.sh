#!/usr/bin/env bash
# Starts the monitor from its build output (made by tests/run.sh) together with what it talks to:
# the serial line (socat), the battery and gateway stand-ins, and an FTP server (pyftpdlib) that
# stores the uploads in /tmp/monitor-ftp/site. Runs under Xvfb where there is no display.
set -u
top=$(cd "$(dirname "$0")" && pwd)
run=$top/src/bin/Debug/net48
export LD_PRELOAD=$top/stubs/bin/libptyioctl.so
trap 'kill $(jobs -p) 2>/dev/null' EXIT
mkdir -p /tmp/monitor-ftp/site
socat pty,raw,echo=0,link=/tmp/battery-monitor pty,raw,echo=0,link=/tmp/battery-standin &
sleep 1
mono "$top/stubs/battery/bin/Debug/net48/battery.exe" /tmp/battery-standin 9600 &
(cd "$run" && exec mono "$top/stubs/gateway/bin/Debug/net48/gateway.exe") &
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -u monitor -P monitor -d /tmp/monitor-ftp &
cd "$run"
if [ -n "${DISPLAY:-}" ]; then MONO_IOMAP=all mono envoy.exe; else MONO_IOMAP=all xvfb-run -a mono envoy.exe; fi
