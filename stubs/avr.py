#!/usr/bin/env python3
"""AVR stand-in (an ATmega328P) with its bootloader: the device end of the serial line for the
Firmware Upload Programm. It follows the protocol written at the top of
002_Bootloader/FirmwareUpload/AVRBootLoader.cs, knows one password, keeps its flash (erased to
0xFF) in FLASHFILE when one is given, and prints what it does. After a disconnect the application
runs, until a new connect request (as after switching the device off and on).
Usage: avr.py DEVICE PASSWORD [FLASHFILE]"""
import os
import sys
import termios
import tty

REVISION, SIGNATURE, FLASH, BUFFER = 0x12, 0x1E950F, 32768, 128
dev = os.open(sys.argv[1], os.O_RDWR | os.O_NOCTTY)
tty.setraw(dev, termios.TCSANOW)
password = sys.argv[2].encode()
path = sys.argv[3] if len(sys.argv) > 3 else None
flash = bytearray(b"\xff" * FLASH)
if path and os.path.exists(path):
    with open(path, "rb") as f:
        flash[:] = f.read()[:FLASH].ljust(FLASH, b"\xff")
pending = b""
session = False


def get(n):
    global pending
    while len(pending) < n:
        pending += os.read(dev, 4096)
    data, pending = pending[:n], pending[n:]
    return data


def number(n):
    return int.from_bytes(get(n), "big")


while True:
    command = get(1)
    if command == b"C":
        if get(get(1)[0]) == password:
            session = True
            info = bytes([REVISION]) + SIGNATURE.to_bytes(3, "big") + FLASH.to_bytes(4, "big") + BUFFER.to_bytes(2, "big")
            os.write(dev, b"K" + info)
            print("connect: password accepted, bootloader running", flush=True)
        else:
            os.write(dev, b"N")
            print("connect: wrong password", flush=True)
    elif not session:
        continue
    elif command == b"W":
        address, n = number(4), number(2)
        data = get(n)
        if address + n > FLASH:
            os.write(dev, b"E")
            print("write 0x%05X, %d bytes: beyond the flash" % (address, n), flush=True)
            continue
        flash[address:address + n] = data
        if path:
            with open(path, "wb") as f:
                f.write(flash)
        os.write(dev, b"K")
        print("write 0x%05X, %d bytes" % (address, n), flush=True)
    elif command == b"R":
        address, n = number(4), number(2)
        os.write(dev, bytes(flash[address:address + n]).ljust(n, b"\xff"))
        print("read 0x%05X, %d bytes" % (address, n), flush=True)
    elif command == b"X":
        session = False
        os.write(dev, b"K")
        print("disconnect: application runs; %d bytes of flash differ from 0xFF" % (FLASH - flash.count(0xFF)), flush=True)
