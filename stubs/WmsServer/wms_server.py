#!/usr/bin/env python3
"""Stand-in for the map server the console asks for map images (the GeoServer WMS at 203.0.113.10:8080, path
/geoserver/ows/wms; its address is the setting WMSSERVER). It answers WMS GetMap requests only, on 127.0.0.1, with a
generated image of the requested WIDTH x HEIGHT in the requested FORMAT (image/jpeg or image/png): a gray checker
of map squares laid on the requested BBOX, so that neighbouring requests join up. Anything else gets a WMS
ServiceException. Python standard library only.

    python3 wms_server.py [port]        (default port 8080)
"""
import math
import struct
import sys
import zlib
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit


def checker(bbox, width, height, step):
    """Gray level of each cell of a step-pixel grid: the map square (10^n map units) its centre falls in."""
    minx, miny, maxx, maxy = bbox
    cell = 10 ** math.floor(math.log10(max(maxx - minx, 1e-9) / 4))
    cols = [math.floor((minx + (i + 0.5) * step * (maxx - minx) / width) / cell) for i in range(-(-width // step))]
    rows = [math.floor((maxy - (j + 0.5) * step * (maxy - miny) / height) / cell) for j in range(-(-height // step))]
    return [[190 if (c + r) % 2 == 0 else 150 for c in cols] for r in rows]


def png(bbox, width, height):
    grid = checker(bbox, width, height, 1)
    raw = b"".join(b"\x00" + bytes(row) for row in grid)

    def chunk(kind, data):
        return struct.pack(">I", len(data)) + kind + data + struct.pack(">I", zlib.crc32(kind + data) & 0xFFFFFFFF)
    return (b"\x89PNG\r\n\x1a\n" + chunk(b"IHDR", struct.pack(">IIBBBBB", width, height, 8, 0, 0, 0, 0))
            + chunk(b"IDAT", zlib.compress(raw)) + chunk(b"IEND", b""))


def huffman(bits, values):
    codes, code, k = {}, 0, 0
    for length in range(1, 17):
        for _ in range(bits[length - 1]):
            codes[values[k]] = (code, length)
            code, k = code + 1, k + 1
        code <<= 1
    return codes


def jpeg(bbox, width, height):
    """Baseline gray JPEG whose 8x8 blocks are flat: each block is its DC value followed by end-of-block."""
    dc_bits, dc_values = [0, 1, 5, 1, 1, 1, 1, 1, 1, 0, 0, 0, 0, 0, 0, 0], list(range(12))
    ac_bits, ac_values = [1] + [0] * 15, [0]
    dc_codes, eob = huffman(dc_bits, dc_values), huffman(ac_bits, ac_values)[0]
    acc, nbits, out = 0, 0, bytearray()

    def put(code, length):
        nonlocal acc, nbits
        acc, nbits = (acc << length) | code, nbits + length
        while nbits >= 8:
            byte = (acc >> (nbits - 8)) & 0xFF
            out.append(byte)
            if byte == 0xFF:
                out.append(0)
            nbits -= 8
        acc &= (1 << nbits) - 1

    previous = 0
    for row in checker(bbox, width, height, 8):
        for level in row:
            dc = 8 * (level - 128)
            diff, previous = dc - previous, dc
            size = abs(diff).bit_length()
            put(*dc_codes[size])
            if size:
                put(diff if diff > 0 else diff + (1 << size) - 1, size)
            put(*eob)
    if nbits:
        put((1 << (8 - nbits)) - 1, 8 - nbits)

    def segment(marker, data):
        return b"\xff" + marker + struct.pack(">H", len(data) + 2) + data
    return (b"\xff\xd8" + segment(b"\xe0", b"JFIF\x00\x01\x01\x00\x00\x01\x00\x01\x00\x00")
            + segment(b"\xdb", b"\x00" + b"\x01" * 64)
            + segment(b"\xc0", struct.pack(">BHHB", 8, height, width, 1) + b"\x01\x11\x00")
            + segment(b"\xc4", b"\x00" + bytes(dc_bits) + bytes(dc_values))
            + segment(b"\xc4", b"\x10" + bytes(ac_bits) + bytes(ac_values))
            + segment(b"\xda", b"\x01\x01\x00\x00\x3f\x00") + bytes(out) + b"\xff\xd9")


class WmsHandler(BaseHTTPRequestHandler):
    def do_GET(self):
        query = {k.upper(): v[0] for k, v in parse_qs(urlsplit(self.path).query).items()}
        try:
            if query.get("REQUEST", "").upper() != "GETMAP":
                raise ValueError("only GetMap is served")
            bbox = [float(v) for v in query["BBOX"].split(",")]
            width, height = int(query["WIDTH"]), int(query["HEIGHT"])
            fmt = query.get("FORMAT", "image/png").lower()
            if len(bbox) != 4 or not (0 < width <= 4096 and 0 < height <= 4096) or fmt not in ("image/png", "image/jpeg"):
                raise ValueError("bad BBOX, WIDTH, HEIGHT or FORMAT")
            body = png(bbox, width, height) if fmt == "image/png" else jpeg(bbox, width, height)
            kind = fmt
        except (KeyError, ValueError) as error:
            body = ('<?xml version="1.0"?><ServiceExceptionReport version="1.1.1"><ServiceException>%s'
                    '</ServiceException></ServiceExceptionReport>' % error).encode()
            kind = "application/vnd.ogc.se_xml"
        self.send_response(200)
        self.send_header("Content-Type", kind)
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


if __name__ == "__main__":
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1]) if len(sys.argv) > 1 else 8080), WmsHandler).serve_forever()
