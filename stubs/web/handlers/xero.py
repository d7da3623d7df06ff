"""Stand-in for Xero's identity server and Accounting API, as the Xero SDK stand-in (stubs/XeroNetStandard) calls it.

POST /xero/connect/token (client credentials, Basic auth) issues a 30-minute bearer token. The first token request of
a client id registers that id, its secret and one organisation named after it; a later request with another secret
is refused. Under /xero/api.xro/2.0/ a valid token reaches its organisation's data:
GET Organisation; GET Contacts (where Field=="value" [AND ...], order, searchTerm, page, pageSize) and PUT/POST
Contacts (a name already in use is refused, as Xero does); GET and PUT/POST BankTransactions (a known contact, a bank
account, line items and a total of zero or more) and BankTransfers (two different accounts, an amount above zero).
Everything sent is kept in memory and read back by the GETs.
"""
import base64, re, secrets, threading, time, uuid
from decimal import Decimal
import json

PREFIX = '/xero'
LOCK = threading.Lock()
CLIENTS = {}   # client id -> secret
ORGS = {}      # client id -> organisation with its Contacts, BankTransactions and BankTransfers
TOKENS = {}    # access token -> (client id, expiry as time.time())
TOKEN_LIFE = 1800
PAGE_SIZE = 100


def reply(status, obj):
    return status, 'application/json', json.dumps(obj)


def error(status, message):
    return reply(status, {'Type': 'ValidationException', 'Message': message, 'Elements': []})


def token(req):
    form = req.form()
    auth = req.headers.get('Authorization') or ''
    if auth.startswith('Basic '):
        cid, _, secret = base64.b64decode(auth[6:]).decode('utf-8').partition(':')
    else:
        cid, secret = form.get('client_id', ''), form.get('client_secret', '')
    if form.get('grant_type') != 'client_credentials' or not cid or not secret:
        return reply(400, {'error': 'unsupported_grant_type' if cid and secret else 'invalid_client'})
    with LOCK:
        if CLIENTS.setdefault(cid, secret) != secret:
            return reply(400, {'error': 'invalid_client'})
        ORGS.setdefault(cid, {'OrganisationID': str(uuid.uuid4()), 'Name': cid, 'TaxNumber': '',
                              'Contacts': [], 'BankTransactions': [], 'BankTransfers': []})
        access = secrets.token_hex(24)
        TOKENS[access] = (cid, time.time() + TOKEN_LIFE)
    return reply(200, {'access_token': access, 'expires_in': TOKEN_LIFE, 'token_type': 'Bearer',
                       'scope': form.get('scope', '')})


def org_of(req):
    auth = req.headers.get('Authorization') or ''
    cid, expires = TOKENS.get(auth[7:], (None, 0)) if auth.startswith('Bearer ') else (None, 0)
    return ORGS.get(cid) if expires > time.time() else None


def matches(where, item):
    for field, value in re.findall(r'(\w+)\s*==\s*"([^"]*)"', where or ''):
        if str(item.get(field, '')).lower() != value.lower():
            return False
    return True


def get_contacts(org, q):
    items = [c for c in org['Contacts'] if matches(q.get('where'), c)]
    if q.get('includeArchived', '').lower() != 'true':
        items = [c for c in items if c['ContactStatus'] != 'ARCHIVED']
    if q.get('IDs'):
        ids = {i.lower() for i in q['IDs'].split(',')}
        items = [c for c in items if c['ContactID'] in ids]
    term = (q.get('searchTerm') or '').lower()
    if term:
        items = [c for c in items if term in c['Name'].lower() or term in c.get('EmailAddress', '').lower()]
    order = (q.get('order') or '').split()
    if order:
        items.sort(key=lambda c: str(c.get(order[0], '')).lower(), reverse=order[1:2] == ['DESC'])
    if q.get('page'):
        size = int(q.get('pageSize') or PAGE_SIZE)
        start = (int(q['page']) - 1) * size
        items = items[start:start + size]
    if q.get('summaryOnly', '').lower() == 'true':
        items = [{k: c[k] for k in ('ContactID', 'Name', 'ContactStatus')} for c in items]
    return reply(200, {'Contacts': items})


def add_contacts(org, body):
    made = []
    for c in body.get('Contacts') or []:
        name = (c.get('Name') or '').strip()
        if not name:
            return error(400, 'The contact name must be given.')
        if any(x['Name'].lower() == name.lower() and x['ContactStatus'] == 'ACTIVE' for x in org['Contacts'] + made):
            return error(400, f'The contact name {name} is already assigned to another contact. '
                              'The contact name must be unique across all active contacts.')
        made.append(dict(c, Name=name, ContactID=str(uuid.uuid4()), ContactStatus='ACTIVE'))
    org['Contacts'].extend(made)
    return reply(200, {'Contacts': made})


def add_transactions(org, body):
    made = []
    contacts = {c['ContactID'] for c in org['Contacts']}
    for t in body.get('BankTransactions') or []:
        if t.get('Type') not in ('RECEIVE', 'SPEND'):
            return error(400, 'Type must be RECEIVE or SPEND.')
        if (t.get('Contact') or {}).get('ContactID', '').lower() not in contacts:
            return error(400, 'The contact could not be found.')
        if not (t.get('BankAccount') or {}).get('AccountID'):
            return error(400, 'A bank account must be given.')
        lines = t.get('LineItems') or []
        if not lines:
            return error(400, 'A bank transaction must have at least one line item.')
        total = sum(Decimal(str(li.get('UnitAmount', 0))) * Decimal(str(li.get('Quantity', 1))) for li in lines)
        if total < 0:
            return error(400, 'The total of a bank transaction cannot be negative.')
        made.append(dict(t, BankTransactionID=str(uuid.uuid4()), Total=float(total), Status='AUTHORISED'))
    org['BankTransactions'].extend(made)
    return reply(200, {'BankTransactions': made})


def add_transfers(org, body):
    made = []
    for t in body.get('BankTransfers') or []:
        src, dst = (t.get('FromBankAccount') or {}).get('AccountID'), (t.get('ToBankAccount') or {}).get('AccountID')
        if not src or not dst or src == dst:
            return error(400, 'A transfer needs two different bank accounts.')
        if Decimal(str(t.get('Amount') or 0)) <= 0:
            return error(400, 'The amount of a transfer must be above zero.')
        made.append(dict(t, BankTransferID=str(uuid.uuid4())))
    org['BankTransfers'].extend(made)
    return reply(200, {'BankTransfers': made})


def handle(req):
    if req.path == '/connect/token' and req.method == 'POST':
        return token(req)
    m = re.fullmatch(r'/api\.xro/2\.0/(\w+)', req.path)
    if not m:
        return 404, 'text/plain', 'no such Xero resource ' + req.path
    with LOCK:
        org = org_of(req)
        if org is None:
            return reply(401, {'Title': 'Unauthorized', 'Detail': 'AuthenticationUnsuccessful'})
        name, writing = m.group(1), req.method in ('PUT', 'POST')
        if name == 'Organisation' and not writing:
            return reply(200, {'Organisations': [{k: org[k] for k in ('OrganisationID', 'Name', 'TaxNumber')}]})
        if name == 'Contacts':
            return add_contacts(org, req.json() or {}) if writing else get_contacts(org, req.query)
        if name == 'BankTransactions':
            return add_transactions(org, req.json() or {}) if writing else reply(200, {name: org[name]})
        if name == 'BankTransfers':
            return add_transfers(org, req.json() or {}) if writing else reply(200, {name: org[name]})
    return 404, 'text/plain', 'no such Xero resource ' + req.path
