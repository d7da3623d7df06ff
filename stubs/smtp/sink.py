#!/usr/bin/env python3
"""SMTP sink for the program's mail: Debian's aiosmtpd on 127.0.0.1, keeping every message it receives in a Maildir.
It also takes SMTP AUTH (PLAIN/LOGIN, any login accepted, no TLS), as the practice's SES servers are used with a login.
Usage: sink.py MAILDIR PORT
"""
import signal, sys, threading
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult


def accept(server, session, envelope, mechanism, auth_data):
    return AuthResult(success=True)


controller = Controller(Mailbox(sys.argv[1]), hostname='127.0.0.1', port=int(sys.argv[2]),
                        authenticator=accept, auth_require_tls=False)
controller.start()
stop = threading.Event()
signal.signal(signal.SIGTERM, lambda *_: stop.set())
signal.signal(signal.SIGINT, lambda *_: stop.set())
stop.wait()
controller.stop()
