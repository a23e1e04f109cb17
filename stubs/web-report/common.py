"""Shared part of the web-report stand-ins in this folder (Python 3 standard library only).

A threaded HTTP or HTTPS server on 127.0.0.1 whose handler reads each request's query and form
(URL-encoded, or multipart/form-data with its files), keeps a session per client by a cookie and
answers /_state with the stand-in's data as XML, which is how a test reads back what arrived.
Pages are matched by their last path part, so a stand-in serves under any base folder.
"""
import argparse, base64, re, secrets, ssl, threading, urllib.parse
import xml.etree.ElementTree as ET
from http.cookies import SimpleCookie
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from html import escape

LOCK = threading.Lock()
SESSIONS = {}


def multipart(ctype, body):
    """Fields and files ({name: (file name, bytes)}) of a multipart/form-data body."""
    boundary = re.search(r'boundary="?([^";]+)', ctype).group(1).encode()
    fields, files = {}, {}
    for part in body.split(b'--' + boundary)[1:-1]:
        head, _, data = part.partition(b'\r\n\r\n')
        head = head.decode('utf-8', 'replace')
        name = re.search(r';\s*name="([^"]*)"', head).group(1)
        data = data[:-2] if data.endswith(b'\r\n') else data
        fn = re.search(r'filename="([^"]*)"', head)
        if fn:
            files[name] = (fn.group(1), data)
        else:
            fields[name] = data.decode('utf-8')
    return fields, files


def options(doc, tracker=True):
    p = argparse.ArgumentParser(description=doc.strip().splitlines()[0])
    p.add_argument('--port', type=int, required=True)
    p.add_argument('--cert', help='PEM certificate: serve HTTPS')
    p.add_argument('--key', help='PEM private key of --cert')
    if tracker:
        p.add_argument('--user', action='append', default=[], metavar='NAME:PASSWORD')
        p.add_argument('--project', action='append', default=[], metavar='NAME:CATEGORY,...')
    return p


def run(handler, args):
    if hasattr(args, 'user'):
        handler.users = dict(u.split(':', 1) for u in args.user)
        handler.projects = [(n, c.split(',')) for n, _, c in (x.partition(':') for x in args.project)]
    srv = ThreadingHTTPServer(('127.0.0.1', args.port), handler)
    if args.cert:
        ctx = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
        ctx.load_cert_chain(args.cert, args.key)
        srv.socket = ctx.wrap_socket(srv.socket, server_side=True)
    srv.serve_forever()


class Handler(BaseHTTPRequestHandler):
    """Subclasses define route(page) and state(root element); self.form, self.files and
    self.session hold the request's data."""
    protocol_version = 'HTTP/1.1'
    title = 'stand-in'
    users, projects = {}, []

    def log_message(self, *a):
        pass

    def handle(self):
        try:
            super().handle()
        except ConnectionResetError:  # a client dropping a kept-alive connection
            pass

    def do_GET(self):
        url = urllib.parse.urlsplit(self.path)
        page = url.path.rsplit('/', 1)[-1]
        self.form = dict(urllib.parse.parse_qsl(url.query, keep_blank_values=True))
        self.files = {}
        body = self.rfile.read(int(self.headers.get('Content-Length') or 0))
        ctype = self.headers.get('Content-Type', '')
        if ctype.startswith('multipart/form-data'):
            fields, self.files = multipart(ctype, body)
            self.form.update(fields)
        elif body:
            self.form.update(urllib.parse.parse_qsl(body.decode(), keep_blank_values=True))
        cookie = SimpleCookie(self.headers.get('Cookie', ''))
        sid = cookie['sid'].value if 'sid' in cookie else ''
        self.new_sid = None
        with LOCK:
            if sid not in SESSIONS:
                sid = self.new_sid = secrets.token_hex(8)
                SESSIONS[sid] = {'token': secrets.token_hex(6)}
            self.session = SESSIONS[sid]
            if page == '_state':
                root = ET.Element('state')
                self.state(root)
                return self.reply(ET.tostring(root, encoding='unicode'), ctype='text/xml')
            if page == '':
                return self.html('<h1>%s</h1>' % self.title)
            self.route(page)

    do_POST = do_GET

    def route(self, page):
        self.reply('Not found: ' + page, 404)

    def state(self, root):
        pass

    def reply(self, text, code=200, location=None, ctype='text/html; charset=utf-8'):
        data = text.encode()
        self.send_response(code)
        if location:
            self.send_header('Location', location)
        if self.new_sid:
            self.send_header('Set-Cookie', 'sid=%s; Path=/' % self.new_sid)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(data)))
        self.end_headers()
        self.wfile.write(data)

    def html(self, body):
        self.reply('<html><head><title>%s</title></head><body>\n%s\n</body></html>' % (self.title, body))

    def redirect(self, page):
        """Relative to the current folder, as the trackers answer."""
        self.reply('', 302, page)


def select(name, options, chosen=None):
    """A <select> of (value, text) pairs, with the chosen value marked selected."""
    return '<select name="%s">%s</select>' % (name, ''.join(
        '<option value="%s"%s>%s</option>' % (escape(str(v)), ' selected="selected"' if str(v) == str(chosen) else '',
                                                escape(str(t))) for v, t in options))


def hidden(name, value):
    return '<input type="hidden" name="%s" value="%s">' % (name, escape(str(value)))


def add_bug(root, bug, keys, texts, files):
    """Appends a <bug> with the given attributes, text elements and attachments (base64)."""
    e = ET.SubElement(root, 'bug', {k: str(bug[k]) for k in keys})
    for tag, key in texts:
        for t in bug[key]:
            ET.SubElement(e, tag).text = t
    for name, data in bug[files]:
        ET.SubElement(e, 'attachment', name=name).text = base64.b64encode(data).decode()
