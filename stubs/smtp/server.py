#!/usr/bin/env python3
"""Stand-in for the site's SMTP mail server, for this program's runs and tests.

The portal sends its e-mail through the SMTP server web.config names (MailServerIP, as
host[:port]). This small server accepts SMTP on 127.0.0.1 (EHLO/HELO, AUTH PLAIN/LOGIN with
any login, MAIL, RCPT, DATA, RSET, NOOP, QUIT) and keeps each message it receives as a file
<n>.eml in --dir: the envelope as X-Mail-From / X-Rcpt-To header lines, then the message as
received. Nothing is relayed. Python 3 standard library only.

    python3 stubs/smtp/server.py [--port 2525] [--dir ./smtp-mail]

Prints "READY <port>" on stdout once it listens (--port 0 takes a free port).
"""
import argparse
import itertools
import os
import socketserver
import sys
import threading

MAIL_DIR = '.'
COUNTER = itertools.count(1)
LOCK = threading.Lock()


class SmtpHandler(socketserver.StreamRequestHandler):
    def reply(self, line):
        self.wfile.write((line + '\r\n').encode('ascii'))
        self.wfile.flush()

    def read_line(self):
        line = self.rfile.readline()
        if not line:
            return None
        return line.decode('utf-8', 'replace').rstrip('\r\n')

    def handle(self):
        self.reply('220 smtp-stub ready')
        sender, recipients = None, []
        while True:
            line = self.read_line()
            if line is None:
                return
            verb = line[:4].upper()
            if verb in ('EHLO', 'HELO'):
                if verb == 'EHLO':
                    self.reply('250-smtp-stub')
                    self.reply('250-AUTH PLAIN LOGIN')
                    self.reply('250 8BITMIME')
                else:
                    self.reply('250 smtp-stub')
            elif verb == 'AUTH':
                parts = line.split()
                if len(parts) >= 2 and parts[1].upper() == 'LOGIN':
                    # Asks for the user name and the password; any login is accepted.
                    if len(parts) < 3:
                        self.reply('334 VXNlcm5hbWU6')
                        self.read_line()
                    self.reply('334 UGFzc3dvcmQ6')
                    self.read_line()
                elif len(parts) == 2:
                    self.reply('334 ')
                    self.read_line()
                self.reply('235 2.7.0 Authentication successful')
            elif verb == 'MAIL':
                sender, recipients = line[line.find(':') + 1:].strip(), []
                self.reply('250 OK')
            elif verb == 'RCPT':
                if sender is None:
                    self.reply('503 MAIL first')
                else:
                    recipients.append(line[line.find(':') + 1:].strip())
                    self.reply('250 OK')
            elif verb == 'DATA':
                if not recipients:
                    self.reply('503 RCPT first')
                    continue
                self.reply('354 End data with <CR><LF>.<CR><LF>')
                lines = []
                while True:
                    raw = self.rfile.readline()
                    if not raw:
                        return
                    if raw in (b'.\r\n', b'.\n'):
                        break
                    if raw.startswith(b'..'):
                        raw = raw[1:]
                    lines.append(raw)
                self.store(sender, recipients, b''.join(lines))
                sender, recipients = None, []
                self.reply('250 OK queued')
            elif verb == 'RSET':
                sender, recipients = None, []
                self.reply('250 OK')
            elif verb == 'NOOP':
                self.reply('250 OK')
            elif verb == 'QUIT':
                self.reply('221 Bye')
                return
            else:
                self.reply('502 Command not implemented')

    def store(self, sender, recipients, data):
        with LOCK:
            n = next(COUNTER)
            while os.path.exists(os.path.join(MAIL_DIR, '%d.eml' % n)):
                n = next(COUNTER)
            head = 'X-Mail-From: %s\r\nX-Rcpt-To: %s\r\n' % (sender, ', '.join(recipients))
            with open(os.path.join(MAIL_DIR, '%d.eml' % n), 'wb') as f:
                f.write(head.encode('utf-8') + data)


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    global MAIL_DIR
    parser = argparse.ArgumentParser(description='SMTP stand-in: keeps each message as a file.')
    parser.add_argument('--port', type=int, default=2525)
    parser.add_argument('--dir', default='./smtp-mail')
    args = parser.parse_args()
    MAIL_DIR = args.dir
    os.makedirs(MAIL_DIR, exist_ok=True)
    server = Server(('127.0.0.1', args.port), SmtpHandler)
    print('READY %d' % server.server_address[1], flush=True)
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass
    sys.exit(0)


if __name__ == '__main__':
    main()
