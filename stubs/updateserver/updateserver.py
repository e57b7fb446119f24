#!/usr/bin/env python3
"""Stand-in for AutoSubmit's update server (003_AutoSubmit, clsFunctions.Check_Updates).

A small HTTP server on 127.0.0.1, Python standard library only. AutoSubmit reaches it as a
proxy: run the program with http_proxy=http://127.0.0.1:PORT (Mono's HttpWebRequest honours
it), so the request for http://<update host>/skins/autosubmit_directory.csv arrives here and
nothing contacts the named host. It answers GET .../skins/autosubmit_directory.csv with the
directory list file given (line 1 the version, then type,URL,PR lines, CRLF) and 404 to
anything else.

    python3 updateserver.py [--port 8765] [--file autosubmit_directory.csv]
"""
import argparse
import os
import sys
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit

HERE = os.path.dirname(os.path.abspath(__file__))


class Handler(BaseHTTPRequestHandler):
    list_file = os.path.join(HERE, "autosubmit_directory.csv")

    def do_GET(self):
        if urlsplit(self.path).path != "/skins/autosubmit_directory.csv":
            self.send_error(404)
            return
        with open(self.list_file, "rb") as f:
            body = f.read()
        self.send_response(200)
        self.send_header("Content-Type", "text/plain")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def log_message(self, fmt, *args):
        sys.stderr.write("updateserver: " + (fmt % args) + "\n")


def main():
    ap = argparse.ArgumentParser(description="AutoSubmit update server stand-in")
    ap.add_argument("--port", type=int, default=8765)
    ap.add_argument("--file", default=Handler.list_file, help="directory list to serve")
    a = ap.parse_args()
    Handler.list_file = os.path.abspath(a.file)
    srv = ThreadingHTTPServer(("127.0.0.1", a.port), Handler)
    sys.stderr.write("updateserver: serving %s on 127.0.0.1:%d\n" % (Handler.list_file, a.port))
    sys.stderr.flush()
    try:
        srv.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == "__main__":
    main()
