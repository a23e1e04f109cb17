#!/usr/bin/env python3
"""Stand-in for the upload site that GalraRia calls: a small HTTPS server (standard library only).

Pages: /updatecheck.txt, /new_setup.exe, /fnvalidator.php, /uploadify/uploadifive.php (stores the
file), /process.php (checks the stored file, answers its link), /remote.php (fetches a localhost URL
and stores it), /f/ID/NAME (the stored files) and /static/NAME (files of the --static folder, a
source for remote URLs). Every stored file lives in STORE/ID/NAME.

  python3 server.py --port 8443 --store /tmp/site --cert cert/cert.pem --key cert/key.pem
"""
import argparse, base64, html, os, re, secrets, ssl, sys, time, urllib.parse, urllib.request
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer

p = argparse.ArgumentParser(description=__doc__.splitlines()[0])
p.add_argument('--port', type=int, default=8443)
p.add_argument('--store', required=True, help='folder for stored files')
p.add_argument('--cert', required=True, help='PEM certificate')
p.add_argument('--key', required=True, help='PEM private key')
p.add_argument('--base', help='base URL used in links (default https://localhost:PORT)')
p.add_argument('--version', default='1.0.0', help='version announced by /updatecheck.txt')
p.add_argument('--installer', help='file served as /new_setup.exe (default: 512 KB generated)')
p.add_argument('--rate', type=int, default=0, help='speed limit of downloads and uploads in KB/s (0: none)')
p.add_argument('--ban-name', help='regex: file names refused by fnvalidator.php')
p.add_argument('--blacklist', help='regex on the original name: "file has been blacklisted"')
p.add_argument('--error999', help='regex on the original name: "Error code 999"')
p.add_argument('--max-mb', type=float, default=1, help='largest remote upload in MB')
p.add_argument('--static', help='folder served under /static/')
args = p.parse_args()
BASE = (args.base or 'https://localhost:%d' % args.port).rstrip('/')
os.makedirs(args.store, exist_ok=True)
if args.installer:
    with open(args.installer, 'rb') as f:
        INSTALLER = f.read()
else:
    INSTALLER = b'MZ' + bytes(i * 7 % 251 for i in range(512 * 1024 - 2))


def matches(rule, name):
    return bool(rule) and re.search(rule, name) is not None


def clean_name(name):
    name = re.split(r'[\\/]', name)[-1].strip()
    return name if name not in ('', '.', '..') else 'file'


def store(name, data):
    """Stores data under a new unique ID; returns the ID."""
    while True:
        sid = secrets.token_hex(6)
        try:
            os.mkdir(os.path.join(args.store, sid))
            break
        except FileExistsError:
            continue
    with open(os.path.join(args.store, sid, clean_name(name)), 'wb') as f:
        f.write(data)
    return sid


def stored_file(sid):
    """Path of the file stored under sid, or None."""
    folder = os.path.join(args.store, sid)
    if not re.fullmatch(r'[0-9a-f]{12}', sid) or not os.path.isdir(folder) or not os.listdir(folder):
        return None
    return os.path.join(folder, os.listdir(folder)[0])


def page(title, text, extra=''):
    return ('<html><head><title>%s</title></head><body><h1>%s</h1><p>%s</p>%s</body></html>'
            % (title, title, text, extra))


def link_page(sid, path):
    """The page whose script shows the link, or a refusal by the name rules."""
    name = os.path.basename(path)
    if matches(args.blacklist, name):
        return page('Refused', 'Sorry, this file has been blacklisted.')
    if matches(args.error999, name):
        return page('Failed', 'The upload failed. Error code 999.')
    link = '%s/f/%s/%s' % (BASE, sid, urllib.parse.quote(name))
    return page('Upload complete', 'Your download links will appear below.',
                '<div id="link1"></div><script>document.getElementById("link1").innerHTML = '
                "'<a href=\"%s\">%s</a>';</script>" % (link, html.escape(name)))


def parse_multipart(body, content_type):
    """Returns {field: value} and {field: (filename, bytes)}."""
    m = re.search(r'boundary=("?)([^";]+)\1', content_type)
    if not m:
        raise ValueError('no boundary')
    fields, files = {}, {}
    for part in body.split(b'--' + m.group(2).encode())[1:]:
        if part.startswith(b'--'):
            break
        head, _, data = part[2:].partition(b'\r\n\r\n')
        if data.endswith(b'\r\n'):
            data = data[:-2]
        name = re.search(rb'\bname="([^"]*)"', head)
        filename = re.search(rb'filename="([^"]*)"', head)
        if not name:
            continue
        if filename:
            files[name.group(1).decode()] = (filename.group(1).decode('utf-8', 'replace'), data)
        else:
            fields[name.group(1).decode()] = data.decode('utf-8', 'replace')
    return fields, files


def fetch(url):
    """Fetches a localhost URL; returns (name, bytes) or an error page (str)."""
    u = urllib.parse.urlsplit(url)
    if u.scheme not in ('http', 'https') or u.hostname not in ('localhost', '127.0.0.1'):
        return page('Failed', 'Remote upload refused: only localhost URLs can be fetched here.')
    limit = int(args.max_mb * 1024 * 1024)
    size_error = page('Failed', 'The file size should be between 1 byte and %g MB.' % args.max_mb)
    try:
        with urllib.request.urlopen(url, timeout=30,
                                    context=ssl.create_default_context(cafile=args.cert)) as r:
            if int(r.headers.get('Content-Length') or 1) > limit:
                return size_error
            data = r.read(limit + 1)
    except Exception as e:
        return page('Failed', 'The URL could not be fetched: %s' % html.escape(str(e)))
    if not 1 <= len(data) <= limit:
        return size_error
    return clean_name(urllib.parse.unquote(u.path)), data


class Handler(BaseHTTPRequestHandler):
    protocol_version = 'HTTP/1.1'

    def reply(self, body, status=200, ctype='text/html; charset=utf-8'):
        data = body.encode() if isinstance(body, str) else body
        self.send_response(status)
        self.send_header('Content-Type', ctype)
        self.send_header('Content-Length', str(len(data)))
        self.send_header('Connection', 'close')
        self.end_headers()
        self.close_connection = True
        if self.command == 'HEAD':
            return
        step = args.rate * 1024 // 10 if args.rate else len(data) or 1
        for i in range(0, len(data), step):
            self.wfile.write(data[i:i + step])
            if args.rate:
                time.sleep(0.1)

    def serve_file(self, path):
        if path and os.path.isfile(path):
            with open(path, 'rb') as f:
                return self.reply(f.read(), ctype='application/octet-stream')
        self.reply(page('Not found', 'No such file.'), 404)

    def query(self):
        """Query values, percent-decoded only: '+' in Base64 stays '+'."""
        q = urllib.parse.urlsplit(self.path).query
        return {k: urllib.parse.unquote(v) for k, _, v in (s.partition('=') for s in q.split('&'))}

    def do_GET(self):
        path = urllib.parse.unquote(urllib.parse.urlsplit(self.path).path)
        if path == '/updatecheck.txt':
            self.reply('DOWNLOAD-URL[%s/new_setup.exe] VERSION[%s]' % (BASE, args.version),
                       ctype='text/plain')
        elif path == '/new_setup.exe':
            self.reply(INSTALLER, ctype='application/octet-stream')
        elif path == '/fnvalidator.php':
            name = self.query().get('fn', '')
            self.reply('Sorry, the file name "%s" is not allowed.' % html.escape(name)
                       if matches(args.ban_name, name) else '###000###')
        elif path == '/process.php':
            self.reply(self.process(self.query().get('data', '')))
        elif re.fullmatch(r'/f/[0-9a-f]{12}/[^/]+', path):
            sid, name = path.split('/')[2:]
            found = stored_file(sid)
            self.serve_file(found if found and os.path.basename(found) == name else None)
        elif path.startswith('/static/') and args.static:
            self.serve_file(os.path.join(args.static, clean_name(path[8:])))
        else:
            self.reply(page('Not found', 'No such page.'), 404)

    do_HEAD = do_GET

    def process(self, data):
        try:
            text = base64.b64decode(data, validate=True).decode('utf-8')
        except Exception:
            return page('Failed', 'The request data could not be read.')
        m = re.fullmatch(r'([^#]*)#0#(\d+);0;@e@#H#([^#]*)#P#(.*)', text, re.S)
        if not m:
            return page('Failed', 'The request data is not valid.')
        path = stored_file(m.group(1))
        if not path:
            return page('Failed', 'The uploaded file was not found.')
        if os.path.getsize(path) != int(m.group(2)):
            return page('Failed', 'The uploaded file is incomplete.')
        return link_page(m.group(1), path)

    def do_POST(self):
        path = urllib.parse.urlsplit(self.path).path
        n, body = int(self.headers.get('Content-Length') or 0), b''
        while len(body) < n:
            chunk = self.rfile.read(min(args.rate * 1024 // 10 or n, n - len(body)))
            if not chunk:
                break
            body += chunk
            if args.rate:
                time.sleep(0.1)
        if path == '/uploadify/uploadifive.php':
            try:
                fields, files = parse_multipart(body, self.headers.get('Content-Type', ''))
                filename, data = files['Filedata']
            except (ValueError, KeyError):
                return self.reply('Invalid upload', 400, 'text/plain')
            self.reply('{"fileName": "%s"}' % store(filename, data))
        elif path == '/remote.php':
            form = urllib.parse.parse_qs(body.decode('utf-8', 'replace'))
            got = fetch(form.get('url', [''])[0])
            if isinstance(got, str):
                return self.reply(got)
            sid = store(*got)
            self.reply(link_page(sid, stored_file(sid)))
        else:
            self.reply(page('Not found', 'No such page.'), 404)


class Server(ThreadingHTTPServer):
    daemon_threads = True

    def finish_request(self, request, client_address):
        # TLS is set up in the connection's own thread, so a slow client blocks no other.
        request.settimeout(60)
        try:
            tls = CONTEXT.wrap_socket(request, server_side=True)
        except (ssl.SSLError, OSError) as e:
            print('TLS handshake failed: %s' % e, file=sys.stderr)
            return
        try:
            Handler(tls, client_address, self)
        finally:
            try:
                tls.settimeout(5)
                tls.unwrap().close()  # close_notify: the client reads to the end cleanly
            except (ssl.SSLError, OSError):
                tls.close()


CONTEXT = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
CONTEXT.load_cert_chain(args.cert, args.key)
if __name__ == '__main__':
    server = Server(('127.0.0.1', args.port), Handler)
    print('Upload site stand-in on %s, files in %s' % (BASE, args.store), flush=True)
    server.serve_forever()
