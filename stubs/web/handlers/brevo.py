"""Stand-in for the Brevo v3 API (/brevo/v3/...), as BrevoSl and the sib_api_v3_sdk stand-in call it when the setting
BrevoApiRoot is http://127.0.0.1:8765/brevo/v3. Every call carries the header api-key; each key is one account with
its own contacts, contact attributes and lists, kept from what was sent. An unknown key answers 401.

  GET    /account                              the account's companyName and email
  GET    /contacts?limit&offset&modifiedSince&filter=equals(ATTR,value)
                                               {contacts, count}: contacts changed after modifiedSince, oldest first
  POST   /contacts                             {email, attributes, listIds, ...} -> 201 {id}; 400 when the e-mail exists
  GET    /contacts/{id or email}               the contact; 404 when there is none
  PUT    /contacts/{id or email}               changes attributes (EMAIL changes the address), listIds and blacklists
  DELETE /contacts/{id or email}
  GET    /contacts/attributes                  {attributes}
  POST   /contacts/attributes/{category}/{name}  {type} or {type: category, enumeration}
  GET    /contacts/lists?limit&offset          {lists, count}
  POST   /contacts/lists                       {name[, folderId]} -> 201 {id}
  POST   /standin/accounts                     how a run sets up an account: {apiKey, companyName, email}

The phone attribute SMS must be 8 to 15 digits with an optional leading "+" ("Invalid phone number") and belong to
one contact only ("SMS is already associated with another Contact"). Date attributes are kept as yyyy-MM-dd.
"""
import datetime, itertools, json, re, threading
from urllib.parse import unquote

PREFIX = '/brevo'
LOCK = threading.Lock()
ACCOUNTS = {}   # api-key -> {account, contacts{id: contact}, attributes[], lists{id: list}}
SEQ = itertools.count(1)


class BrevoError(Exception):
    def __init__(self, status, code, message):
        super().__init__(message)
        self.status, self.body = status, {'code': code, 'message': message}


def reply(status, obj=None):
    return status, 'application/json', '' if obj is None else json.dumps(obj)


def now():
    return datetime.datetime.now(datetime.timezone.utc)


def stamp(d):
    return d.strftime('%Y-%m-%dT%H:%M:%S.') + '%03dZ' % (d.microsecond // 1000)


def handle(req):
    path = req.path.rstrip('/') or '/'
    with LOCK:
        try:
            if req.method == 'POST' and path == '/standin/accounts':
                a = req.json()
                ACCOUNTS[a['apiKey']] = {'account': {'companyName': a.get('companyName', ''), 'email': a.get('email', '')},
                                         'contacts': {}, 'attributes': [], 'lists': {}}
                return reply(201, ACCOUNTS[a['apiKey']]['account'])
            if not path.startswith('/v3/'):
                raise BrevoError(404, 'not_found', 'no such path')
            acct = ACCOUNTS.get(req.headers.get('api-key') or '')
            if acct is None:
                raise BrevoError(401, 'unauthorized', 'Key not found')
            return api(acct, req, path[3:])
        except BrevoError as e:
            return reply(e.status, e.body)


def api(acct, req, path):
    m, q = req.method, req.query
    if path == '/account' and m == 'GET':
        return reply(200, acct['account'])
    if path == '/contacts/attributes' and m == 'GET':
        return reply(200, {'attributes': acct['attributes']})
    if path.startswith('/contacts/attributes/') and m == 'POST':
        category, name = path.split('/')[3:5]
        if any(a['name'] == name for a in acct['attributes']):
            raise BrevoError(400, 'invalid_parameter', 'Attribute name must be unique')
        body = req.json() or {}
        attr = {'name': name, 'category': category, 'type': body.get('type', 'text')}
        if body.get('enumeration'):
            attr['enumeration'] = body['enumeration']
        acct['attributes'].append(attr)
        return reply(201)
    if path == '/contacts/lists':
        if m == 'POST':
            lst = {'id': next(SEQ), 'name': req.json()['name'], 'folderId': req.json().get('folderId', 1), 'uniqueSubscribers': 0}
            acct['lists'][lst['id']] = lst
            return reply(201, {'id': lst['id']})
        lists = list(acct['lists'].values())
        for lst in lists:
            lst['uniqueSubscribers'] = sum(1 for c in acct['contacts'].values() if lst['id'] in c['listIds'])
        offset, limit = int(q.get('offset', 0)), int(q.get('limit', 10))
        return reply(200, {'lists': lists[offset:offset + limit], 'count': len(lists)})
    if path == '/contacts':
        if m == 'POST':
            return create(acct, req.json())
        return reply(200, search(acct, q))
    if path.startswith('/contacts/'):
        contact = find(acct, unquote(path[len('/contacts/'):]))
        if m == 'GET':
            return reply(200, public(contact))
        if m == 'DELETE':
            del acct['contacts'][contact['id']]
            return reply(204)
        if m == 'PUT':
            update(acct, contact, req.json() or {})
            return reply(204)
    raise BrevoError(404, 'not_found', '%s %s is not served' % (m, path))


def find(acct, id_or_email):
    for c in acct['contacts'].values():
        if str(c['id']) == id_or_email or (c['email'] or '').lower() == id_or_email.lower():
            return c
    raise BrevoError(404, 'document_not_found', 'Contact does not exist')


def search(acct, q):
    found = list(acct['contacts'].values())
    if q.get('modifiedSince'):
        since = datetime.datetime.fromisoformat(q['modifiedSince'].replace('Z', '+00:00'))
        found = [c for c in found if c['_modified'] > since]
    f = re.match(r'equals\((\w+),(.*)\)$', q.get('filter', ''))
    if f:
        found = [c for c in found if str(c['attributes'].get(f.group(1), '')) == f.group(2).strip('"')]
    found.sort(key=lambda c: c['_modified'])
    offset, limit = int(q.get('offset', 0)), int(q.get('limit', 50))
    return {'contacts': [public(c) for c in found[offset:offset + limit]], 'count': len(found)}


def public(c):
    return {k: v for k, v in c.items() if not k.startswith('_')}


def check_sms(acct, contact_id, attributes):
    sms = attributes.get('SMS')
    if sms in (None, ''):
        return
    if not re.fullmatch(r'\+?\d{8,15}', str(sms)):
        raise BrevoError(400, 'invalid_parameter', 'Invalid phone number')
    if any(c['attributes'].get('SMS') == sms and c['id'] != contact_id for c in acct['contacts'].values()):
        raise BrevoError(400, 'duplicate_parameter', 'SMS is already associated with another Contact')


def set_attributes(acct, contact, attributes):
    types = {a['name']: a['type'] for a in acct['attributes']}
    for name, value in attributes.items():
        if name == 'EMAIL':
            contact['email'] = value
        elif value is None:
            contact['attributes'].pop(name, None)
        else:
            contact['attributes'][name] = str(value)[:10] if types.get(name) == 'date' and value else value


def create(acct, body):
    email = body.get('email')
    if email and any((c['email'] or '').lower() == email.lower() for c in acct['contacts'].values()):
        raise BrevoError(400, 'duplicate_parameter', 'Contact already exist')
    attributes = body.get('attributes') or {}
    check_sms(acct, None, attributes)
    t = now()
    contact = {'id': next(SEQ), 'email': email, 'emailBlacklisted': bool(body.get('emailBlacklisted')),
               'smsBlacklisted': bool(body.get('smsBlacklisted')), 'createdAt': stamp(t), 'modifiedAt': stamp(t),
               'listIds': list(body.get('listIds') or []), 'listUnsubscribed': [], 'attributes': {}, '_modified': t}
    set_attributes(acct, contact, attributes)
    acct['contacts'][contact['id']] = contact
    return reply(201, {'id': contact['id']})


def update(acct, contact, body):
    attributes = body.get('attributes') or {}
    check_sms(acct, contact['id'], attributes)
    set_attributes(acct, contact, attributes)
    for flag in ('emailBlacklisted', 'smsBlacklisted'):
        if flag in body:
            contact[flag] = bool(body[flag])
    if body.get('listIds') is not None:
        contact['listIds'] = sorted(set(contact['listIds']) | set(body['listIds']))
    t = now()
    contact['modifiedAt'], contact['_modified'] = stamp(t), t
