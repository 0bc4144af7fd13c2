#!/usr/bin/env python3
"""Stands in for the update server's content: writes the update-information XML the program
reads (UpdateInformation31Series.xml), a 31S firmware file in the .selnodor format that
TabFormUpgrade.ExtractAndLoadData reads, and a PC software package, into a folder served by
`python3 -m http.server --bind 127.0.0.1 PORT`. The PC software version defaults to the
program's own (no hand-off); pass a higher --pc to offer one."""
import argparse, gzip, os, struct

p = argparse.ArgumentParser()
p.add_argument("--firmware", default="01.100")
p.add_argument("--pc", default="0.0.0.0")
p.add_argument("--date", default="2025/06/01")
p.add_argument("--out", default=os.path.dirname(os.path.abspath(__file__)))
a = p.parse_args()

def pack(raw):
    # gzip whose first two bytes the reader overwrites with the gzip magic before unpacking
    return b"\0\0" + gzip.compress(raw, mtime=0)[2:]

def selnodor(sections, name):
    # section count, 32 spare bytes, per section: data offset, size, flash offset, 32-byte name; data
    table, data, at = b"", b"", 36 + 44 * len(sections)
    for flash, d in sections:
        table += struct.pack("<III32s", at + len(data), len(d), flash, name)
        data += d
    return pack(struct.pack("<I32x", len(sections)) + table + data)

# Two 4 KiB pages (Pcug writes 4 KiB at a time): program start at 0, and the page holding the
# model (FsmPCUGConst.ADDRESS_OF_MODEL 0x3AFFD0) and version (ADDRESS_OF_VERSION 0x3AFFE0).
info = bytearray(b"\xff" * 0x1000)
info[0xFD0:0xFF0] = b"SELNODOR-GS-006".ljust(16, b"\0") + a.firmware.encode().ljust(16, b"\0")
files = {"31SR-%s.selnodor" % a.firmware: selnodor([(0, bytes(range(256)) * 16), (0x3AF000, bytes(info))], a.firmware.encode()),
         "DataConnection31.exe.selnodor": pack(("DC31 %s\n" % a.pc).encode())}
entry = '''  <Update model="%s" date="%s">
    <version>%s</version><directory>/</directory><file-name>%s</file-name><file-name-fjm></file-name-fjm>
    <file-size>%d bytes</file-size><information>%s</information>
  </Update>
'''
xml = '<?xml version="1.0" encoding="utf-8"?>\n<UpdateInformation xmlns="elnozo">\n'
for (model, version, what), name in zip([("31SR", a.firmware, "31S firmware"), ("DC31", a.pc, "PC software")], files):
    xml += entry % (model, a.date, version, name, len(files[name]), what + " " + version)
files["UpdateInformation31Series.xml"] = (xml + "</UpdateInformation>\n").encode()
for name, body in files.items():
    with open(os.path.join(a.out, name), "wb") as f:
        f.write(body)
