"""Stand-in for an internet time source, as the service's clock check (TimeCheck.BackgroundCheck) reads it when its
setting TimeSourceUrl is http://127.0.0.1:8765/time:

  GET  /time          the source's current UTC time as ISO 8601 text, e.g. 2024-05-01T12:00:00.123Z
  POST /time/offset   body: the seconds (may be negative) by which the source's clock is ahead of this machine's,
                      so that a run can make this machine's clock look wrong; 0 puts it back
"""
import datetime

PREFIX = '/time'
OFFSET = [0.0]


def handle(req):
    if req.method == 'GET' and req.path == '/':
        now = datetime.datetime.now(datetime.timezone.utc) + datetime.timedelta(seconds=OFFSET[0])
        return 200, 'text/plain', now.strftime('%Y-%m-%dT%H:%M:%S.%f')[:-3] + 'Z'
    if req.method == 'POST' and req.path == '/offset':
        try:
            OFFSET[0] = float(req.text().strip())
        except ValueError:
            return 400, 'text/plain', 'the body must be a number of seconds'
        return 200, 'text/plain', str(OFFSET[0])
    return 404, 'text/plain', 'not found'
