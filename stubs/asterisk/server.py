#!/usr/bin/env python3
"""Stand-in for an Asterisk phone server's manager port (AMI), for runs and tests of click-to-call
and the admin's phone dialer.

It speaks the manager protocol as the portal sends it: a greeting line, then actions of
"Key: value" lines ended by a blank line. Login takes the --user/--secret pair; Originate (ring a
channel, then dial Exten) and Hangup need a logged-in connection; Logoff ends it. No phone rings:
each action is written as one line to --log ("Originate Channel=SIP/200 Exten=15551234567 ...")
with its answer, so a run can see which calls the portal placed.

    python3 stubs/asterisk/server.py [--port 0] [--user admin] [--secret amp111] [--log calls.log]
prints "READY <port>" once it listens. Python 3 standard library only.
"""
import argparse
import socketserver
import threading

LOCK = threading.Lock()
ARGS = None


def log(line):
    with LOCK:
        if ARGS.log:
            with open(ARGS.log, 'a') as f:
                f.write(line + '\n')


class Handler(socketserver.StreamRequestHandler):
    def reply(self, lines):
        self.wfile.write(('\r\n'.join(lines) + '\r\n\r\n').encode('ascii'))

    def handle(self):
        self.wfile.write(b'Asterisk Call Manager/1.1\r\n')
        logged_in = False
        action = {}
        for raw in self.rfile:
            line = raw.decode('ascii', 'replace').rstrip('\r\n')
            if line:
                key, _, value = line.partition(':')
                action[key.strip().lower()] = value.strip()
                continue
            if not action:
                continue
            name = action.get('action', '').lower()
            if name == 'login':
                logged_in = action.get('username') == ARGS.user and action.get('secret') == ARGS.secret
                answer = ['Response: Success', 'Message: Authentication accepted'] if logged_in else \
                    ['Response: Error', 'Message: Authentication failed']
            elif name == 'logoff':
                answer = ['Response: Goodbye', 'Message: Thanks for all the fish.']
            elif not logged_in:
                answer = ['Response: Error', 'Message: Permission denied']
            elif name == 'originate' and action.get('channel', '') not in ('', 'SIP/') and action.get('exten'):
                answer = ['Response: Success', 'Message: Originate successfully queued']
            elif name == 'hangup' and action.get('channel', '') not in ('', 'SIP/'):
                answer = ['Response: Success', 'Message: Channel Hungup']
            else:
                answer = ['Response: Error', 'Message: Missing or invalid fields']
            if 'actionid' in action:
                answer.insert(1, 'ActionID: ' + action['actionid'])
            if name != 'login':
                log('%s %s -> %s' % (action.get('action', ''), ' '.join(
                    '%s=%s' % (k.capitalize(), v) for k, v in action.items() if k not in ('action', 'secret')), answer[0][10:]))
            self.reply(answer)
            if name == 'logoff':
                return
            action = {}


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    global ARGS
    parser = argparse.ArgumentParser()
    parser.add_argument('--port', type=int, default=0)
    parser.add_argument('--user', default='admin')
    parser.add_argument('--secret', default='amp111')
    parser.add_argument('--log', default='')
    ARGS = parser.parse_args()
    server = Server(('127.0.0.1', ARGS.port), Handler)
    print('READY %d' % server.server_address[1], flush=True)
    server.serve_forever()


if __name__ == '__main__':
    main()
