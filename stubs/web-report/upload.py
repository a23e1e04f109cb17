#!/usr/bin/env python3
"""Stand-in for the web site that receives PridaDex's HTTP/HTTPS report upload (WebTools.HttpUploadFiles).

Any POST with a multipart/form-data body is stored as STORE/N/ (its files under their names and its
fields in fields.txt, one "name: value" block each) and answered 200; /_state lists the uploads
with their fields and files (base64) as XML.

  python3 upload.py --port 8082 --store /tmp/reports [--cert cert.pem --key key.pem]
"""
import base64, os
import xml.etree.ElementTree as ET
import common

UPLOADS = []


class Upload(common.Handler):
    title = 'Report upload stand-in'

    def route(self, page):
        if self.command != 'POST' or not self.files:
            return self.reply('A multipart POST with a file is expected', 400)
        folder = os.path.join(self.store, str(len(UPLOADS) + 1))
        os.makedirs(folder)
        for name, data in self.files.values():
            with open(os.path.join(folder, os.path.basename(name.replace('\\', '/'))), 'wb') as f:
                f.write(data)
        with open(os.path.join(folder, 'fields.txt'), 'w', encoding='utf-8') as f:
            f.writelines('%s: %s\n' % kv for kv in self.form.items())
        UPLOADS.append((self.path, dict(self.form), dict(self.files)))
        self.html('<p>Stored %d file(s) as upload %d.</p>' % (len(self.files), len(UPLOADS)))

    def state(self, root):
        for path, fields, files in UPLOADS:
            e = ET.SubElement(root, 'upload', path=path)
            for name, value in fields.items():
                ET.SubElement(e, 'field', name=name).text = value
            for field, (name, data) in files.items():
                ET.SubElement(e, 'file', field=field, name=name).text = base64.b64encode(data).decode()


if __name__ == '__main__':
    p = common.options(__doc__, tracker=False)
    p.add_argument('--store', required=True, help='folder for the uploads')
    args = p.parse_args()
    Upload.store = args.store
    common.run(Upload, args)
