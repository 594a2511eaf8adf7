#!/usr/bin/env bash
# Serial line stand-in: a pty pair made by socat. The program's end is linked at /dev/ttyUSB<n>
# (the first free n, which Mono's SerialPort.GetPortNames lists); the device stand-in
# stubs/<name>.py runs on the other end with the remaining arguments. Prints "port <path>" first.
# Usage: stubs/serial/line.sh focuser|pic|avr [arguments...]
set -u
stubs=$(cd "$(dirname "$0")/.." && pwd)
n=0
while [ -e /dev/ttyUSB$n ]; do n=$((n + 1)); done
port=/dev/ttyUSB$n
dev=$(mktemp -u /tmp/device.XXXXXX)
socat pty,link=$port,rawer pty,link=$dev,rawer &
trap 'kill $! 2>/dev/null' EXIT
while [ ! -e $dev ] || [ ! -e $port ]; do sleep 0.1; done
echo "port $port"
python3 -u "$stubs/$1.py" "$dev" "${@:2}"
