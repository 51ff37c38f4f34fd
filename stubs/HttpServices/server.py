#!/usr/bin/env python3
"""Stand-in for the outside HTTP services the project calls, for local runs and tests.

- GET  /webservices/radius.php?key=K&zip=Z&radius=R  postal codes within R miles of Z, computed
       from zipcodes.csv (great-circle distance), as <zip> elements; an <error> when Z is unknown
       or the key is blank.
- GET  /webservices/accountinfo.php?key=K&format=xml  <calls_used>: the radius calls made with K.
- POST any other path: the job-board (text/xml) posts and XML transactions. The body is kept and
       answered from what it holds: the hidden <input> fields of a form post, or the root element
       and child count of an XML document.
- GET  /received  the kept POST bodies, one per line (newlines inside a body escaped as \\n).
Usage: server.py [port] (default 8089); listens on 127.0.0.1.
"""
import csv, math, os, re, sys, xml.etree.ElementTree as ET
from collections import Counter
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlparse, parse_qs
from xml.sax.saxutils import escape

HERE = os.path.dirname(os.path.abspath(__file__))
with open(os.path.join(HERE, "zipcodes.csv")) as f:
    ZIPS = {r["zip"]: (float(r["latitude"]), float(r["longitude"])) for r in csv.DictReader(f)}
calls, received = Counter(), []


def miles(a, b):
    la1, lo1, la2, lo2 = map(math.radians, (*a, *b))
    h = math.sin((la2 - la1) / 2) ** 2 + math.cos(la1) * math.cos(la2) * math.sin((lo2 - lo1) / 2) ** 2
    return 3958.8 * 2 * math.asin(math.sqrt(h))


def radius(q):
    key, zipcode = q.get("key", [""])[0], q.get("zip", [""])[0].strip()
    if not key:
        return "<results><error>No key given</error></results>"
    calls[key] += 1
    if zipcode not in ZIPS:
        return "<results><error>Zip code %s not found</error></results>" % escape(zipcode)
    r = float(q.get("radius", ["0"])[0] or 0)
    near = sorted((miles(ZIPS[zipcode], p), z) for z, p in ZIPS.items())
    return "<results>%s</results>" % "".join(
        "<result><zip>%s</zip><distance>%.1f</distance></result>" % (z, d) for d, z in near if d <= r)


def answer_post(body):
    fields = dict(re.findall(r'name="([^"]*)"\s+value="([^"]*)"', body))
    if fields:
        boards = sum(1 for k in fields if k.startswith("board_id_"))
        return "<response><action>%s</action><requisition_number>%s</requisition_number><boards>%d</boards></response>" % (
            escape(fields.get("action", "")), escape(fields.get("requisition_number", "")), boards)
    try:
        root = ET.fromstring(body)
    except ET.ParseError as e:
        return "<response><error>%s</error></response>" % escape(str(e))
    return "<response><root>%s</root><children>%d</children></response>" % (escape(root.tag), len(root))


class Handler(BaseHTTPRequestHandler):
    def reply(self, text, ctype="text/xml"):
        data = text.encode()
        self.send_response(200)
        self.send_header("Content-Type", ctype)
        self.send_header("Content-Length", str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_GET(self):
        url = urlparse(self.path)
        q = parse_qs(url.query)
        if url.path.endswith("/radius.php"):
            self.reply(radius(q))
        elif url.path.endswith("/accountinfo.php"):
            self.reply("<account><calls_used>%d</calls_used></account>" % calls[q.get("key", [""])[0]])
        elif url.path == "/received":
            self.reply("".join(b.replace("\n", "\\n") + "\n" for b in received), "text/plain")
        else:
            self.send_error(404)

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0))).decode("utf-8", "replace")
        received.append(body)
        self.reply(answer_post(body))

    def log_message(self, *args):
        pass


if __name__ == "__main__":
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 8089
    server = ThreadingHTTPServer(("127.0.0.1", port), Handler)
    print("HTTP stand-in listening on 127.0.0.1:%d" % port, flush=True)
    server.serve_forever()
