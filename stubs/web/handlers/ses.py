"""Stand-in for the practice's e-mail status feed (SES delivery notifications), as EmailSms's Ses calls it when the
setting SesUrlRoot is http://127.0.0.1:8765:

  GET    /ses/{practiceId}               the stored items of the practice, oldest first
  DELETE /ses/{practiceId}/{timestamp}   removes that item (404 when there is none)
  POST   /ses/{practiceId}               stores an item, or a list of them, the way the notification service
                                         would: {eventType, messageId, info[, timestamp][, expires][, practiceId]}

eventType is kept in lower case and info as a JSON string (an object sent is serialised), as the feed gives them;
timestamp (epoch ms) defaults to now, made unique within the practice; expires (epoch s) to 14 days later;
practiceId, the id the item carries, to the one in the path.
"""
import json, threading, time

PREFIX = '/ses'
LOCK = threading.Lock()
ITEMS = {}   # practiceId (lower case) -> {timestamp: item}


def reply(status, obj):
    return status, 'application/json', json.dumps(obj)


def handle(req):
    parts = [p for p in req.path.split('/') if p]
    if not parts:
        return reply(404, {'message': 'practice id missing'})
    practice = parts[0].lower()
    with LOCK:
        items = ITEMS.setdefault(practice, {})
        if req.method == 'GET' and len(parts) == 1:
            return reply(200, [items[t] for t in sorted(items)])
        if req.method == 'DELETE' and len(parts) == 2:
            if items.pop(int(parts[1]), None) is None:
                return reply(404, {'message': 'no item %s' % parts[1]})
            return reply(200, {'deleted': int(parts[1])})
        if req.method == 'POST' and len(parts) == 1:
            sent = req.json()
            stored = [store(practice, items, i) for i in (sent if isinstance(sent, list) else [sent])]
            return reply(201, stored)
    return reply(405, {'message': '%s %s is not served' % (req.method, req.path)})


def store(practice, items, sent):
    if not sent.get('messageId') or not sent.get('eventType'):
        raise ValueError('an item needs messageId and eventType')
    ts = int(sent.get('timestamp') or time.time() * 1000)
    while ts in items:
        ts += 1
    info = sent.get('info', {})
    item = {'eventType': sent['eventType'].lower(),
            'info': info if isinstance(info, str) else json.dumps(info),
            'expires': int(sent.get('expires') or ts // 1000 + 14 * 86400),
            'practiceId': sent.get('practiceId', practice),
            'messageId': sent['messageId'],
            'timestamp': ts}
    items[ts] = item
    return item
