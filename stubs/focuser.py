#!/usr/bin/env python3
"""Focuser stand-in: the device end of the serial line for the focuser driver (Focuser.vb).
Commands and replies are lines ending in LF:
  #            -> FD
  A:, S:n, D:n, X:n, B: and any other command -> its first letter
  M:n          -> M; the position then travels to n within TRAVEL seconds (I -> I:true meanwhile)
  P            -> P:<position>      I -> I:true or I:false      H -> H, stops the travel
  T            -> T:<temperature> in invariant culture, or T:false when started with --no-sensor
The temperature is read from TEMPFILE (a number, 20.0 when missing) at each T, so writing to the
file while it runs changes it.  Usage: focuser.py DEVICE [TEMPFILE | --no-sensor]"""
import os
import sys
import time
import termios
import tty

TRAVEL = 1.0
dev = os.open(sys.argv[1], os.O_RDWR | os.O_NOCTTY)
tty.setraw(dev, termios.TCSANOW)
arg = sys.argv[2] if len(sys.argv) > 2 else None
start = target = 0
t0 = 0.0
temp = 20.0


def position():
    done = min(1.0, (time.time() - t0) / TRAVEL)
    return round(start + (target - start) * done)


def answer(cmd):
    global start, target, t0, temp
    if cmd == "#":
        return "FD"
    if cmd.startswith("M:"):
        start, target, t0 = position(), int(cmd[2:]), time.time()
        return "M"
    if cmd == "P":
        return "P:%d" % position()
    if cmd == "I":
        return "I:%s" % str(position() != target).lower()
    if cmd == "H":
        start = target = position()
        return "H"
    if cmd == "T":
        if arg == "--no-sensor":
            return "T:false"
        try:
            with open(arg) as f:
                temp = float(f.read())
        except (TypeError, OSError, ValueError):
            pass
        return "T:%.2f" % temp
    return cmd[:1]


buf = b""
while True:
    buf += os.read(dev, 256)
    while b"\n" in buf:
        line, buf = buf.split(b"\n", 1)
        cmd = line.decode("ascii", "replace").strip()
        if cmd:
            reply = answer(cmd)
            print("%-10s -> %s" % (cmd, reply), flush=True)
            os.write(dev, reply.encode() + b"\n")
