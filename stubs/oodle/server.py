#!/usr/bin/env python3
"""Stand-in for the Oodle classifieds category feed (clsOodleClassifieds.USR_Classifieds_Main).

The Oodle classifieds page reads http://developer.oodle.com/files/xml/oodle_categories.xml, an
outside service that is never contacted here. This small HTTP server on 127.0.0.1 is reached as
the site's proxy (fastcgi-mono-server4 runs with http_proxy=http://127.0.0.1:PORT; Mono's
HttpWebRequest honours it): it answers GET .../files/xml/oodle_categories.xml with the category
file given (a DOCTYPE line, then one <root> element per top category) and 404 to anything else.
Python 3 standard library only.

    python3 stubs/oodle/server.py [--port 0] [--file oodle_categories.xml]

Prints "READY <port>" on stdout once it listens (--port 0 takes a free port).
"""
import argparse
import os
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))


class Handler(BaseHTTPRequestHandler):
    feed_file = os.path.join(HERE, "oodle_categories.xml")

    def do_GET(self):
        if urlsplit(self.path).path != "/files/xml/oodle_categories.xml":
            self.send_error(404)
            return
        with open(self.feed_file, "rb") as f:
            body = f.read()
        self.send_response(200)
        self.send_header("Content-Type", "text/xml")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def log_message(self, fmt, *args):
        sys.stderr.write("oodle: " + (fmt % args) + "\n")


def main():
    ap = argparse.ArgumentParser(description="Stand-in for the Oodle category feed.")
    ap.add_argument("--port", type=int, default=0)
    ap.add_argument("--file", default=Handler.feed_file)
    args = ap.parse_args()
    Handler.feed_file = args.file
    server = ThreadingHTTPServer(("127.0.0.1", args.port), Handler)
    print("READY %d" % server.server_address[1], flush=True)
    server.serve_forever()


if __name__ == "__main__":
    main()
