#!/usr/bin/env python3
"""Stand-in for the OS Features API (the WFS at https://api.os.uk/features/v1/wfs; its address is the setting
OSFEATURESURL) that the surface-type jobs ask for the topography areas around their assets. It answers WFS
GetFeature requests for typeNames=Topography_TopographicArea on 127.0.0.1 with GeoJSON: the areas of the GeoJSON
FeatureCollection file named when it starts (each a Polygon in British National Grid with the properties TOID and
DescriptiveGroup), read again at every request so that its areas can be replaced while it runs; a missing file holds
no areas. The areas whose bounding box meets the request's BBOX (minx,miny,maxx,maxy[,crs]) are kept, in the file's
order, and paged by startIndex and count. Anything else gets an error. Python standard library only.

    python3 os_features.py <port> <areas.geojson>
"""
import json
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, urlsplit


def bounds(geometry):
    xs = [xy[0] for ring in geometry["coordinates"] for xy in ring]
    ys = [xy[1] for ring in geometry["coordinates"] for xy in ring]
    return min(xs), min(ys), max(xs), max(ys)


def get_feature(query, areas_file):
    if query.get("REQUEST", "").upper() != "GETFEATURE" or query.get("TYPENAMES") != "Topography_TopographicArea":
        raise ValueError("only GetFeature of Topography_TopographicArea is served")
    minx, miny, maxx, maxy = [float(v) for v in query["BBOX"].split(",")[:4]]
    start, count = int(query.get("STARTINDEX", "0")), int(query.get("COUNT", "100"))
    try:
        with open(areas_file, encoding="utf-8") as f:
            features = json.load(f)["features"]
    except FileNotFoundError:
        features = []
    matched = []
    for feature in features:
        fminx, fminy, fmaxx, fmaxy = bounds(feature["geometry"])
        if fminx <= maxx and fmaxx >= minx and fminy <= maxy and fmaxy >= miny:
            matched.append(feature)
    return {"type": "FeatureCollection", "features": matched[start:start + count]}


class FeaturesHandler(BaseHTTPRequestHandler):
    def do_GET(self):
        query = {k.upper(): v[0] for k, v in parse_qs(urlsplit(self.path).query).items()}
        try:
            body, status = json.dumps(get_feature(query, self.server.areas_file)).encode(), 200
        except (KeyError, ValueError) as error:
            body, status = json.dumps({"code": 400, "message": str(error)}).encode(), 400
        self.send_response(status)
        self.send_header("Content-Type", "application/json")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


if __name__ == "__main__":
    server = ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), FeaturesHandler)
    server.areas_file = sys.argv[2]
    server.serve_forever()
