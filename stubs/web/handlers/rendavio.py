"""Stand-in for the Rendavio API (/rendavio/...), as Rendavio's Actions and RendavioAuth call it when the settings
RendavioUrl / RendavioTestUrl are http://127.0.0.1:8765/rendavio:

  POST /login                    form apiKey=... -> {jwt, user{_id, displayName, currentSite, jwtExpiry}}; 401 for an
                                 unknown key. A token lasts one hour, or the key's tokenMinutes (jwtExpiry in local time,
                                 as the client reads it).
  GET  /api/system/current-time  {"t": now, UTC}
  POST /api/events               (Bearer token) stores the event; an "sms" event needs the site's default SMS
                                 caller id, else 400 "No default SMS CallerId"
  GET  /api/events               (Bearer token) the events stored for the key
  GET  /api/sites                (Bearer token) the key's site
  POST /standin/keys             how a run sets up an account: {apiKey, displayName, site[, smsCallerId, tokenMinutes]}
  GET  /standin/events           every stored event, with the Authorization header it came with

A missing or unknown token answers 401.
"""
import datetime, itertools, json, secrets, threading

PREFIX = '/rendavio'
LOCK = threading.Lock()
KEYS = {}     # apiKey -> {displayName, site, smsCallerId, tokenMinutes, _id}
TOKENS = {}   # jwt -> (apiKey, expiry UTC)
EVENTS = []   # stored events, each with apiKey and authorization
SEQ = itertools.count(1)


def reply(status, obj):
    return status, 'application/json', json.dumps(obj)


def handle(req):
    path = req.path.rstrip('/') or '/'
    with LOCK:
        if req.method == 'POST' and path == '/standin/keys':
            k = req.json()
            KEYS[k['apiKey']] = {'_id': 'u%d' % next(SEQ), 'displayName': k.get('displayName', ''),
                                 'site': k.get('site', ''), 'smsCallerId': k.get('smsCallerId'),
                                 'tokenMinutes': k.get('tokenMinutes', 60)}
            return reply(201, KEYS[k['apiKey']])
        if req.method == 'GET' and path == '/standin/events':
            return reply(200, EVENTS)
        if req.method == 'POST' and path == '/login':
            return login(req.form().get('apiKey', ''))
        if req.method == 'GET' and path == '/api/system/current-time':
            return reply(200, {'t': datetime.datetime.now(datetime.timezone.utc).isoformat().replace('+00:00', 'Z')})
        key = authorised(req)
        if key is None:
            return reply(401, {'message': 'Unauthorized'})
        if path == '/api/events' and req.method == 'POST':
            event = req.json()
            if event.get('contentType') == 'sms' and not KEYS[key]['smsCallerId']:
                return reply(400, {'message': 'No default SMS CallerId'})
            event.update(_id='e%d' % next(SEQ), apiKey=key, authorization=req.headers.get('Authorization'),
                         callerId=KEYS[key]['smsCallerId'])
            EVENTS.append(event)
            return reply(201, event)
        if path == '/api/events' and req.method == 'GET':
            return reply(200, [e for e in EVENTS if e['apiKey'] == key])
        if path == '/api/sites' and req.method == 'GET':
            return reply(200, [{'_id': KEYS[key]['_id'] + '-site', 'name': KEYS[key]['site']}])
    return reply(404, {'message': '%s %s is not served' % (req.method, req.path)})


def login(api_key):
    user = KEYS.get(api_key)
    if user is None:
        return reply(401, {'message': 'Invalid API key'})
    jwt = secrets.token_hex(16)
    expiry = datetime.datetime.now(datetime.timezone.utc) + datetime.timedelta(minutes=user['tokenMinutes'])
    TOKENS[jwt] = (api_key, expiry)
    local = expiry.astimezone().replace(tzinfo=None).isoformat(timespec='seconds')
    return reply(200, {'jwt': jwt, 'user': {'_id': user['_id'], 'displayName': user['displayName'],
                                            'currentSite': user['site'], 'roles': ['admin'], 'jwtExpiry': local}})


def authorised(req):
    auth = req.headers.get('Authorization') or ''
    token = auth[7:] if auth.lower().startswith('bearer ') else ''
    key, expiry = TOKENS.get(token, (None, None))
    if key is None or expiry < datetime.datetime.now(datetime.timezone.utc):
        return None
    return key
