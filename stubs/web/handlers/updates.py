"""Stand-in for the update site, as the service's Updater reads it when its settings ZtVersionUri and ZtUpdateUri
are http://127.0.0.1:8765/updates/ZTVersion.txt and http://127.0.0.1:8765/updates/ZTSetup.msi:

  GET /updates/ZTVersion.txt                 the version published last (404 while none is)
  GET /updates/ZTSetup.msi                   its installer package
  PUT /updates/ZTSetup.msi?version=1.2.3.4   body: an installer package; publishes it as that version
"""
import re, threading

PREFIX = '/updates'
LOCK = threading.Lock()
PUBLISHED = {}   # 'version' -> text, 'package' -> bytes


def handle(req):
    with LOCK:
        if req.method == 'GET' and req.path == '/ZTVersion.txt':
            if 'version' not in PUBLISHED:
                return 404, 'text/plain', 'no version published'
            return 200, 'text/plain', PUBLISHED['version']
        if req.method == 'GET' and req.path == '/ZTSetup.msi':
            if 'package' not in PUBLISHED:
                return 404, 'text/plain', 'no package published'
            return 200, 'application/x-msi', PUBLISHED['package']
        if req.method == 'PUT' and req.path == '/ZTSetup.msi':
            version = req.query.get('version', '')
            if not re.fullmatch(r'\d+(\.\d+){1,3}', version):
                return 400, 'text/plain', 'version must be like 1.2.3.4'
            if not req.body:
                return 400, 'text/plain', 'the package is empty'
            PUBLISHED.update(version=version, package=req.body)
            return 200, 'text/plain', version
    return 404, 'text/plain', 'not found'
