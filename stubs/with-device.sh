#!/bin/bash
# Start of the stand-in serial line: builds the pseudo-terminal shim, links a socat
# pseudo-terminal pair, serves the stand-in Modbus device on one end and runs COMMAND (under an
# X display, for the Windows Forms timers) with MODBUS_PORT set to the other end.
# Usage: stubs/with-device.sh COMMAND...
set -e
here="$(cd "$(dirname "$0")" && pwd)"
run="$(mktemp -d)"
gcc -shared -fPIC -o "$run/pty-serial-line.so" "$here/pty-serial-line.c" -ldl
socat pty,raw,echo=0,link="$run/A" pty,raw,echo=0,link="$run/B" &
socat_pid=$!
stop() { kill $device_pid $socat_pid 2>/dev/null || true; rm -rf "$run"; }
trap stop EXIT
for i in $(seq 50); do [ -e "$run/A" ] && [ -e "$run/B" ] && break; sleep 0.1; done
/usr/bin/python3 "$here/modbus-device.py" "$run/B" &
device_pid=$!
line="$(readlink -f "$run/B")"
until ls -l /proc/$device_pid/fd 2>/dev/null | grep -q " $line\$"; do
    kill -0 $device_pid
    sleep 0.1
done
set +e
MODBUS_PORT="$run/A" LD_PRELOAD="$run/pty-serial-line.so" xvfb-run -a "$@"
