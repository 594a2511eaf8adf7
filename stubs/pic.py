#!/usr/bin/env python3
"""PIC16F887 stand-in with its bootloader: the device end of the serial line for Form1
(002_Bootloader/src). The probe byte 105 is answered with 62 (PIC16F887). Any other byte starts a
record: the bytes of one Intel HEX line without its ':' (length, address high, address low, type,
data, checksum). Each record's checksum is checked; a good one is answered with 75 (PIC OK) and its
data (type 00) is written into the program memory kept here. Every record is printed.
Usage: pic.py DEVICE"""
import os
import sys
import termios
import tty

dev = os.open(sys.argv[1], os.O_RDWR | os.O_NOCTTY)
tty.setraw(dev, termios.TCSANOW)
memory = {}
upper = 0
record = b""
while True:
    for byte in os.read(dev, 256):
        if not record and byte == 105:
            print("probe 105 -> 62", flush=True)
            os.write(dev, bytes([62]))
            continue
        record += bytes([byte])
        if len(record) < 5 or len(record) < 5 + record[0]:
            continue
        length, address, kind, data = record[0], (record[1] << 8) | record[2], record[3], record[4:-1]
        good = sum(record) % 256 == 0
        if good and kind == 0:
            for i, value in enumerate(data):
                memory[upper + address + i] = value
        elif good and kind == 4:
            upper = int.from_bytes(data, "big") << 16
        print("record addr=%04X type=%02X len=%d data=%s checksum %s, memory holds %d bytes"
              % (address, kind, length, data.hex().upper(), "good" if good else "bad", len(memory)), flush=True)
        if good:
            os.write(dev, bytes([75]))
        record = b""
