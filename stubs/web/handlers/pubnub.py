"""Stand-in for the Pubnub relay: a message bus between processes on this machine.

POST /pubnub/publish/{publishKey}/{subscribeKey}/{channel}  body: the message as JSON
     -> {"timetoken": "..."}; the message is kept for the channel under that subscribe key.
GET  /pubnub/subscribe/{subscribeKey}/{channel[,channel...]}?timetoken=T[&wait=seconds]
     -> {"timetoken": "...", "messages": [{"channel", "message", "timetoken"}]}
     timetoken=0 answers at once with the current timetoken (where a new subscriber starts); otherwise
     the call waits (long poll, 20 s by default) until a message newer than T is published.
Example: curl -d '"hello"' http://127.0.0.1:8765/pubnub/publish/pub/sub/practice
"""
import json
import threading
import time

PREFIX = '/pubnub'
KEEP = 1000  # messages kept per channel

COND = threading.Condition()
CHANNELS = {}  # (subscribe key, channel) -> [(timetoken, message)]
LAST = [time.time_ns() // 100]


def _answer(status, obj):
    return status, 'application/json', json.dumps(obj)


def _publish(sub_key, channel, req):
    try:
        message = json.loads(req.text())
    except ValueError:
        return _answer(400, {'error': 'the message is not JSON'})
    with COND:
        LAST[0] = max(time.time_ns() // 100, LAST[0] + 1)
        kept = CHANNELS.setdefault((sub_key, channel), [])
        kept.append((LAST[0], message))
        del kept[:-KEEP]
        COND.notify_all()
        return _answer(200, {'timetoken': str(LAST[0])})


def _newer(sub_key, channels, tt):
    return [{'channel': c, 'message': m, 'timetoken': str(t)}
            for c in channels for t, m in CHANNELS.get((sub_key, c), []) if t > tt]


def _subscribe(sub_key, channels, req):
    tt = int(req.query.get('timetoken', '0') or 0)
    deadline = time.time() + float(req.query.get('wait', '20'))
    with COND:
        if tt == 0:
            return _answer(200, {'timetoken': str(LAST[0]), 'messages': []})
        found = _newer(sub_key, channels, tt)
        while not found and time.time() < deadline:
            COND.wait(deadline - time.time())
            found = _newer(sub_key, channels, tt)
        last = max([int(m['timetoken']) for m in found] + [tt])
        found.sort(key=lambda m: int(m['timetoken']))
        return _answer(200, {'timetoken': str(last), 'messages': found})


def handle(req):
    parts = req.path.strip('/').split('/')
    if req.method == 'POST' and len(parts) == 4 and parts[0] == 'publish':
        return _publish(parts[2], parts[3], req)
    if req.method == 'GET' and len(parts) == 3 and parts[0] == 'subscribe':
        return _subscribe(parts[1], parts[2].split(','), req)
    return _answer(404, {'error': 'unknown relay call ' + req.method + ' ' + req.path})
