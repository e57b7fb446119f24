#!/usr/bin/env python3
"""Stand-in for the card payment gateways the portal posts to (billing), for runs and tests.

The site reaches it as its HTTP proxy (http_proxy/https_proxy, set by scripts/site.sh for the
portal's process): no request leaves this machine. Authorize.Net (AIM transact.dll and the ARB XML
API) is answered here, the other outside services by stubs/services/services.py, and a host given with
--route HOST=PORT is handed on to the stand-in on that 127.0.0.1 port (the request as a proxy gets it);
every other host is refused. The tunnel (CONNECT) an https address asks for is ended here for the
Authorize.Net hosts, with the certificate given by --cert and --key (scripts/site.sh makes it and has
only the site's process trust it), so their requests are answered like the others; every other tunnel,
and every tunnel without --cert, is refused. A charge is declined, unless a test's own call has asked for
approvals first:

    GET http://127.0.0.1:<port>/approve?count=N     the next N charges are approved
    GET http://127.0.0.1:<port>/log                 the requests seen, one a line

    python3 stubs/gateways/server.py [--port 0] [--route HOST=PORT ...] [--cert CERT.pem --key KEY.pem]
                                                    prints "READY <port>" once it listens
Python 3 standard library only.
"""
import argparse
import http.client
import http.server
import os
import ssl
import sys
import threading
import urllib.parse
import uuid

sys.path.insert(0, os.path.join(os.path.dirname(os.path.abspath(__file__)), '..', 'services'))
import services  # noqa: E402

LOCK = threading.Lock()
STATE = {'approve': 0, 'log': []}
ROUTES = {}
TLS = {'context': None}


class Handler(http.server.BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.0'
    host = ''  # the host of the tunnel the requests come through, which their paths lack

    def answer(self, code, body, ctype='text/plain'):
        data = body.encode('utf-8')
        self.send_response(code)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def do_CONNECT(self):
        with LOCK:
            STATE['log'].append('CONNECT ' + self.path)
        host = self.path.rsplit(':', 1)[0].lower()
        if TLS['context'] is None or not host.endswith('authorize.net'):
            return self.answer(403, 'tunnels are refused by the gateway stand-in')
        self.send_response(200, 'Connection established')
        self.end_headers()
        tunnel = TLS['context'].wrap_socket(self.connection, server_side=True)
        Tunnel(tunnel, self.client_address, self.server, host)
        tunnel.close()
        self.close_connection = True

    def do_GET(self):
        self.handle_request(b'')

    def do_POST(self):
        length = int(self.headers.get('Content-Length') or 0)
        self.handle_request(self.rfile.read(length))

    def handle_request(self, body):
        url = urllib.parse.urlsplit('https://' + self.host + self.path if self.host else self.path)
        host = (url.hostname or '').lower()
        with LOCK:
            STATE['log'].append(self.command + ' ' + urllib.parse.urlunsplit(url))
        if host in ('', '127.0.0.1', 'localhost'):
            if url.path == '/approve':
                count = int(urllib.parse.parse_qs(url.query).get('count', ['1'])[0])
                with LOCK:
                    STATE['approve'] = count
                return self.answer(200, 'approving the next %d charges' % count)
            if url.path == '/log':
                with LOCK:
                    return self.answer(200, '\n'.join(STATE['log']))
            return self.answer(404, 'not found')
        if host in ROUTES:
            return self.hand_on(ROUTES[host], body)
        reply = services.answer(self.command, url, body)
        if reply:
            return self.answer(*reply)
        if not host.endswith('authorize.net'):
            return self.answer(502, 'no stand-in for ' + host)
        form = urllib.parse.parse_qs(body.decode('utf-8', 'replace'))
        with LOCK:
            approved = STATE['approve'] > 0
            if approved:
                STATE['approve'] -= 1
        if url.path.endswith('.api'):  # ARB subscription (XML)
            code = 'Ok' if approved else 'Error'
            return self.answer(200, '<?xml version="1.0" encoding="utf-8"?><ARBCreateSubscriptionResponse>'
                               '<messages><resultCode>%s</resultCode></messages></ARBCreateSubscriptionResponse>' % code,
                               'text/xml')
        amount = form.get('x_amount', ['0'])[0]
        invoice = form.get('x_invoice_num', [''])[0]
        fields = [''] * 40
        if approved:
            fields[0:4] = ['1', '1', '1', 'This transaction has been approved.']
            fields[6] = uuid.uuid4().hex[:10]
        else:
            fields[0:4] = ['2', '2', '2', 'This transaction has been declined.']
            fields[6] = '0'
        fields[4], fields[7], fields[9] = ('STANDIN' if approved else ''), invoice, amount
        self.answer(200, '|'.join(fields))

    def hand_on(self, port, body):
        conn = http.client.HTTPConnection('127.0.0.1', port, timeout=60)
        headers = {k: v for k, v in self.headers.items() if k.lower() not in ('proxy-connection', 'connection')}
        conn.request(self.command, self.path, body or None, headers)
        reply = conn.getresponse()
        data = reply.read()
        self.send_response(reply.status)
        for k, v in reply.getheaders():
            if k.lower() not in ('content-length', 'connection', 'transfer-encoding'):
                self.send_header(k, v)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)
        conn.close()

    def log_message(self, fmt, *args):
        pass


class Tunnel(Handler):
    """The requests inside a tunnel the stand-in ends itself."""

    def __init__(self, connection, address, server, host):
        self.host = host
        super().__init__(connection, address, server)


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument('--port', type=int, default=0)
    parser.add_argument('--route', action='append', default=[], help='HOST=PORT: hand HOST on to 127.0.0.1:PORT')
    parser.add_argument('--cert', help='certificate (PEM) for the Authorize.Net tunnels')
    parser.add_argument('--key', help='its private key (PEM)')
    args = parser.parse_args()
    if args.cert:
        TLS['context'] = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
        TLS['context'].load_cert_chain(args.cert, args.key)
    for route in args.route:
        host, port = route.split('=')
        ROUTES[host.lower()] = int(port)
    server = http.server.ThreadingHTTPServer(('127.0.0.1', args.port), Handler)
    print('READY %d' % server.server_address[1], flush=True)
    server.serve_forever()


if __name__ == '__main__':
    main()
