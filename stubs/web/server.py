#!/usr/bin/env python3
"""Local web stand-in: one HTTP server on 127.0.0.1 that plays the outside web services the program calls
(payment gateways, Brevo, Rendavio, the SES status feed, the Pubnub relay, the update site, the time source, ...).

Each service is a module in handlers/ with PREFIX (the first path segment it answers, e.g. "/stripe") and
handle(req) -> (status, content_type, body). A handler keeps what it was sent in memory and answers from it;
no answer is canned. Usage: python3 server.py [port]   (default 8765)
"""
import importlib, os, pkgutil, sys, threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import urlsplit, parse_qs

HERE = os.path.dirname(os.path.abspath(__file__))
sys.path.insert(0, HERE)
import handlers  # noqa: E402

ROUTES = {}
for m in pkgutil.iter_modules(handlers.__path__):
    mod = importlib.import_module('handlers.' + m.name)
    if hasattr(mod, 'PREFIX'):
        ROUTES[mod.PREFIX.rstrip('/')] = mod

LOCK = threading.RLock()


class Request:
    def __init__(self, method, path, query, headers, body):
        self.method, self.path, self.query, self.headers, self.body = method, path, query, headers, body

    def text(self):
        return self.body.decode('utf-8', 'replace')

    def form(self):
        return {k: v[-1] for k, v in parse_qs(self.text(), keep_blank_values=True).items()}

    def json(self):
        import json
        return json.loads(self.text() or 'null')


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'
    disable_nagle_algorithm = True  # headers and body go out as separate writes; don't hold the second for an ACK

    def _serve(self):
        parts = urlsplit(self.path)
        length = int(self.headers.get('Content-Length') or 0)
        body = self.rfile.read(length) if length else b''
        seg = '/' + parts.path.lstrip('/').split('/', 1)[0]
        mod = ROUTES.get(seg)
        if mod is None:
            status, ctype, out = 404, 'text/plain', 'no stand-in for ' + seg
        else:
            rest = parts.path[len(seg):] or '/'
            req = Request(self.command, rest, {k: v[-1] for k, v in parse_qs(parts.query, keep_blank_values=True).items()},
                          self.headers, body)
            try:
                status, ctype, out = mod.handle(req)
            except Exception as e:  # the stand-in answers a fault as a server error, as a real service would
                status, ctype, out = 500, 'text/plain', repr(e)
        data = out if isinstance(out, bytes) else str(out).encode('utf-8')
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    do_GET = do_POST = do_PUT = do_DELETE = do_PATCH = _serve

    def log_message(self, fmt, *args):
        if os.environ.get('WEB_STANDIN_LOG'):
            sys.stderr.write('%s %s\n' % (self.address_string(), fmt % args))


def main():
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 8765
    srv = ThreadingHTTPServer(('127.0.0.1', port), Handler)
    srv.daemon_threads = True
    print('web stand-in on 127.0.0.1:%d serving %s' % (port, ', '.join(sorted(ROUTES))), flush=True)
    srv.serve_forever()


if __name__ == '__main__':
    main()
