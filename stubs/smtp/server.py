#!/usr/bin/python3
"""Stand-in for the SMTP server that PridaDex sends reports to (a relay, a relay with STARTTLS, or
the MX host of a domain), built on Debian's python3-aiosmtpd: AUTH LOGIN/PLAIN for one user,
STARTTLS with the given certificate, recipients matching --refuse answered 550, and every accepted
message stored as STORE/N.eml (N = 1, 2, ...).

  /usr/bin/python3 server.py --port 2525 --store /tmp/mails [--user U --password P]
                             [--cert cert.pem --key key.pem] [--refuse REGEX]
"""
import argparse, asyncio, itertools, os, re, ssl
from aiosmtpd.smtp import SMTP, AuthResult, LoginPassword

p = argparse.ArgumentParser(description=__doc__.splitlines()[0])
p.add_argument('--host', default='127.0.0.1')
p.add_argument('--port', type=int, default=25)
p.add_argument('--store', required=True, help='folder for the received messages')
p.add_argument('--user', help='with --password: AUTH required')
p.add_argument('--password')
p.add_argument('--cert', help='with --key: STARTTLS offered and required')
p.add_argument('--key')
p.add_argument('--refuse', help='regex: recipients refused with 550')
a = p.parse_args()
os.makedirs(a.store, exist_ok=True)
numbers = itertools.count(1)


class Store:
    async def handle_RCPT(self, server, session, envelope, address, rcpt_options):
        if a.refuse and re.search(a.refuse, address):
            return '550 5.1.1 <%s>: recipient refused' % address
        envelope.rcpt_tos.append(address)
        return '250 OK'

    async def handle_DATA(self, server, session, envelope):
        name = os.path.join(a.store, '%d.eml' % next(numbers))
        with open(name + '.part', 'wb') as f:
            f.write(envelope.original_content)
        os.rename(name + '.part', name)
        return '250 OK stored as ' + os.path.basename(name)


def authenticate(server, session, envelope, mechanism, data):
    ok = isinstance(data, LoginPassword) and (data.login, data.password) == (
        a.user.encode(), a.password.encode())
    return AuthResult(success=ok, handled=False)  # not handled: aiosmtpd answers 235 or 535


tls = None
if a.cert:
    tls = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
    tls.load_cert_chain(a.cert, a.key)
loop = asyncio.new_event_loop()
loop.run_until_complete(loop.create_server(lambda: SMTP(
    Store(), hostname='localhost', tls_context=tls, require_starttls=tls is not None,
    authenticator=authenticate if a.user else None, auth_required=bool(a.user),
    auth_require_tls=tls is not None, loop=loop), a.host, a.port))
loop.run_forever()
