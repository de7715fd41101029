#!/usr/bin/env python3
"""Stand-in for the firmware signing tool, to make input for the example's sign-check job.

sign_file.py IN OUT [TYPE] [CPU] [TEXT] appends the 64-byte trailer the library's FileSigner
checks: DE AD BE EF, the payload length (u32 little endian), the checksum (u32 little endian) and
52 bytes of "name#version#product". Checksum: the type's seed plus the sum of
(byte + 2) * (index + the cpu's offset), modulo 2**32.
"""
import struct, sys

SEEDS = {"MONITOR": 2713, "APPLICATION": 17827, "PARAMETERS": 11011}
OFFSETS = {"STM32F1XX": 3, "STM32F2XX": 7, "STM32F3XX": 13, "STM32F4XX": 19, "AT-MEGA64": 29,
           "AT-MEGA128": 37, "KINETIS-FREESCALE": 43, "LPC2368": 61, "LPC2468": 67, "ANY": 53}

src, dst = sys.argv[1], sys.argv[2]
kind = sys.argv[3] if len(sys.argv) > 3 else "APPLICATION"
cpu = sys.argv[4] if len(sys.argv) > 4 else "STM32F4XX"
text = (sys.argv[5] if len(sys.argv) > 5 else "demo_fw#2.0.1#DEMO").encode("ascii")[:52]
data = open(src, "rb").read()
total = SEEDS[kind]
for i, b in enumerate(data):
    total = (total + (b + 2) * (i + OFFSETS[cpu])) % 2**32
trailer = bytes([0xDE, 0xAD, 0xBE, 0xEF]) + struct.pack("<II", len(data), total) + text.ljust(52, b"\0")
open(dst, "wb").write(data + trailer)
