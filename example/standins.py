#!/usr/bin/env python3
"""Stand-ins for the two outside servers the module calls, which can't be had here; example/start.sh
starts this on 127.0.0.1:8099 and web.config's appSettings point the module at it:
- the licence server (DMX_LicenseServer): refuses every activation; the module shows the reply as its
  report and stays unactivated;
- the language-pack server (DMX_LanguagePackServer): POST .../Packs.ashx?cmd=list with the form fields
  locale and objects (the installed packages, a DataTable as XML) lists the packs it holds for those
  packages in that locale, each folder example/packs/<package name>/<locale>/; GET /packs/<package
  name>/<locale>.zip sends that folder zipped, its files named by their path from the site root.
Usage: standins.py [port]"""
import io
import os
import sys
import zipfile
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import parse_qs, quote, unquote, urlsplit
from xml.sax.saxutils import quoteattr

PACKS = os.path.join(os.path.dirname(os.path.abspath(__file__)), 'packs')
REFUSAL = '"Activation refused: this licence server activates no licence."'


def pack_folder(name, locale):
    folder = os.path.join(PACKS, name, locale)
    inside = os.path.realpath(folder).startswith(os.path.realpath(PACKS) + os.sep)
    return folder if inside and '..' not in (name + locale) and os.path.isdir(folder) else None


class Handler(BaseHTTPRequestHandler):
    def reply(self, status, body, content_type):
        self.send_response(status)
        self.send_header('Content-Type', content_type)
        self.send_header('Content-Length', str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def do_GET(self):
        path = urlsplit(self.path).path
        if path.lower().endswith('/activation/activate'):
            return self.reply(200, REFUSAL.encode(), 'application/json; charset=utf-8')
        parts = [unquote(p) for p in path.split('/')]
        if len(parts) == 4 and parts[1] == 'packs' and parts[3].endswith('.zip'):
            folder = pack_folder(parts[2], parts[3][:-4])
            if folder:
                data = io.BytesIO()
                with zipfile.ZipFile(data, 'w', zipfile.ZIP_DEFLATED) as z:
                    for base, _, files in os.walk(folder):
                        for f in files:
                            full = os.path.join(base, f)
                            z.write(full, os.path.relpath(full, folder).replace(os.sep, '/'))
                return self.reply(200, data.getvalue(), 'application/zip')
        self.reply(404, b'Not found', 'text/plain')

    def do_POST(self):
        if not urlsplit(self.path).path.lower().endswith('/packs.ashx'):
            return self.reply(404, b'Not found', 'text/plain')
        form = parse_qs(self.rfile.read(int(self.headers.get('Content-Length') or 0)).decode('utf-8'))
        locale = form.get('locale', [''])[0]
        out = ['<LanguagePacks>']
        try:
            objects = ET.fromstring(form.get('objects', [''])[0])
        except ET.ParseError:
            objects = []
        for obj in objects:
            fields = {field.tag.lower(): field.text or '' for field in obj}
            name, version = fields.get('name', ''), fields.get('version', '')
            if pack_folder(name, locale):
                url = 'http://%s/packs/%s/%s.zip' % (self.headers.get('Host'), quote(name), quote(locale))
                out.append('<Object name=%s><Pack url=%s locale=%s version=%s /></Object>'
                           % (quoteattr(name), quoteattr(url), quoteattr(locale), quoteattr(version)))
        out.append('</LanguagePacks>')
        self.reply(200, ''.join(out).encode('utf-8'), 'text/xml; charset=utf-8')

    def log_message(self, fmt, *args):
        sys.stderr.write('%s %s\n' % (self.log_date_time_string(), fmt % args))


if __name__ == '__main__':
    ThreadingHTTPServer(('127.0.0.1', int(sys.argv[1]) if len(sys.argv) > 1 else 8099), Handler).serve_forever()
