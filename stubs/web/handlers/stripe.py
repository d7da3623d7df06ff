"""Stand-in for the Stripe API (/stripe/v1/...) as Stripe.net calls it when StripeSl's setting StripeApiBase is
http://127.0.0.1:8765/stripe, and for the practice's link service (/stripe/lambda/...) behind StripeSl.Lambda.

Each secret key (Authorization: Bearer sk_...) is one account with its own customers, payment methods, setup and
payment intents, charges, refunds, balance transactions, payouts and webhook endpoints; a publishable key (pk_)
may only create tokens. Approve/decline rule: a card whose number ends in an odd digit is declined
(HTTP 402, card_error / card_declined; the failed charge is kept), any other card is charged. A succeeded charge
adds a balance transaction (fee 1.75% + 30); a refund adds a negative one; a payout (at most the balance, the
sum of all balance transactions) pays out every balance transaction not yet paid out. Lists are newest first and page with limit (1-100), starting_after, ending_before
and created[lt|lte|gt|gte]; customers/search takes name:'..' AND email:'..' AND metadata['k']:'..'.
"""
import itertools, json, re, threading, time, uuid
from urllib.parse import parse_qsl

PREFIX = '/stripe'
LOCK = threading.Lock()
ACCOUNTS = {}            # secret key -> {kind: {id: object}}
LINKS = {}               # link key -> {url, data, ttl, created}
SEQ = itertools.count(1)
DECLINED = ('card_declined', 'Your card was declined.')
KINDS = {'customers': 'cus', 'payment_methods': 'pm', 'setup_intents': 'seti', 'payment_intents': 'pi',
         'charges': 'ch', 'refunds': 're', 'payouts': 'po', 'balance_transactions': 'txn', 'tokens': 'tok',
         'webhook_endpoints': 'we', 'sources': 'card'}


class StripeError(Exception):
    def __init__(self, status, type_, message, code=None, **extra):
        super().__init__(message)
        self.status, self.body = status, dict(type=type_, message=message, code=code, **extra)


def reply(status, obj):
    return status, 'application/json', json.dumps(obj)


def nested(pairs):
    """Stripe form keys a[b][c]=v (and a[0]=v) -> nested dicts."""
    out = {}
    for key, value in pairs:
        parts = re.findall(r'[^\[\]]+', key)
        d = out
        for p in parts[:-1]:
            d = d.setdefault(p, {})
        d[parts[-1]] = value
    return out


def handle(req):
    path = req.path.rstrip('/') or '/'
    with LOCK:
        try:
            if path.startswith('/lambda/'):
                return lambda_service(req, path[len('/lambda'):])
            return api(req, path)
        except StripeError as e:
            return reply(e.status, {'error': e.body})


def new_id(kind):
    return '%s_%s' % (KINDS[kind], uuid.uuid4().hex[:16])


def put(acct, kind, obj):
    obj.setdefault('created', int(time.time()))
    obj['_seq'] = next(SEQ)
    acct.setdefault(kind, {})[obj['id']] = obj
    return obj


def public(obj):
    """The object as the API shows it: without the stand-in's own _fields, at any depth."""
    if isinstance(obj, dict):
        return {k: public(v) for k, v in obj.items() if not k.startswith('_')}
    return [public(v) for v in obj] if isinstance(obj, list) else obj


def find(acct, kind, oid, label):
    obj = acct.get(kind, {}).get(oid)
    if obj is None:
        raise StripeError(404, 'invalid_request_error', "No such %s: '%s'" % (label, oid), 'resource_missing', param='id')
    return obj


def last_digit_odd(number):
    return number[-1:].isdigit() and int(number[-1]) % 2 == 1


def page(acct, kind, q, keep=lambda o: True):
    """A Stripe list: newest first, limit 1-100, starting_after / ending_before, created range."""
    limit = int(q.get('limit') or 10)
    if not 1 <= limit <= 100:
        raise StripeError(400, 'invalid_request_error',
                          'Invalid integer: %s. This value must be greater than or equal to 1 and less than or equal to 100.'
                          % limit, 'parameter_invalid_integer', param='limit')
    rows = sorted((o for o in acct.get(kind, {}).values() if keep(o)), key=lambda o: (o['created'], o['_seq']), reverse=True)
    created = q.get('created')
    if isinstance(created, dict):
        ops = {'lt': lambda a, b: a < b, 'lte': lambda a, b: a <= b, 'gt': lambda a, b: a > b, 'gte': lambda a, b: a >= b}
        for op, v in created.items():
            rows = [o for o in rows if ops[op](o['created'], int(v))]
    elif created:
        rows = [o for o in rows if o['created'] == int(created)]
    ids = [o['id'] for o in rows]
    if q.get('starting_after'):
        rows = rows[ids.index(find(acct, kind, q['starting_after'], 'object')['id']) + 1:]
        more = len(rows) > limit
        rows = rows[:limit]
    elif q.get('ending_before'):
        rows = rows[:ids.index(find(acct, kind, q['ending_before'], 'object')['id'])]
        more = len(rows) > limit
        rows = rows[-limit:]
    else:
        more = len(rows) > limit
        rows = rows[:limit]
    return {'object': 'list', 'data': [public(o) for o in rows], 'has_more': more, 'url': '/v1/' + kind}


def account(req):
    auth = req.headers.get('Authorization') or ''
    key = auth[7:].strip() if auth.startswith('Bearer ') else ''
    if not re.match(r'^(sk|pk|rk)_(test|live)_\S+$', key):
        raise StripeError(401, 'invalid_request_error', 'Invalid API Key provided: %s' % (key[:8] + '...'))
    return key, ACCOUNTS.setdefault(key, {})


def add_balance_transaction(acct, source, type_, amount, currency, fee=0):
    fee_details = [{'amount': fee, 'currency': currency, 'description': 'Stripe processing fees', 'type': 'stripe_fee'}] if fee else []
    return put(acct, 'balance_transactions', {
        'id': new_id('balance_transactions'), 'object': 'balance_transaction', 'amount': amount, 'currency': currency,
        'fee': fee, 'fee_details': fee_details, 'net': amount - fee, 'source': source, 'type': type_,
        'status': 'available', 'payout': None})


def card_of(acct, pm_id):
    """The payment method (or legacy card source) and its card number."""
    pm = acct.get('payment_methods', {}).get(pm_id) or acct.get('sources', {}).get(pm_id)
    if pm is None:
        raise StripeError(400, 'invalid_request_error', "No such PaymentMethod: '%s'" % pm_id, 'resource_missing',
                          param='payment_method')
    return pm, (pm.get('card') or pm)['_number']


def charge_card(acct, f, pm_id, customer, payment_intent=None):
    """Makes the charge for the card; a declined card keeps a failed charge and raises the 402."""
    declined = last_digit_odd(card_of(acct, pm_id)[1])
    amount, currency = int(f.get('amount') or 0), (f.get('currency') or 'aud').lower()
    ch = put(acct, 'charges', {
        'id': new_id('charges'), 'object': 'charge', 'amount': amount, 'amount_refunded': 0, 'currency': currency,
        'customer': customer, 'description': f.get('description'), 'metadata': f.get('metadata') or {},
        'payment_method': pm_id, 'payment_intent': payment_intent, 'paid': not declined, 'refunded': False,
        'captured': not declined, 'status': 'failed' if declined else 'succeeded',
        'failure_code': DECLINED[0] if declined else None, 'failure_message': DECLINED[1] if declined else None,
        'balance_transaction': None, 'livemode': False})
    if not declined:
        fee = round(amount * 0.0175) + 30
        ch['balance_transaction'] = add_balance_transaction(acct, ch['id'], 'charge', amount, currency, fee)['id']
    return ch


def api(req, path):
    key, acct = account(req)
    m, q = req.method, nested(req.query.items())
    f = nested(parse_qsl(req.text(), keep_blank_values=True)) if m == 'POST' else {}
    seg = path.strip('/').split('/')
    if seg[0] != 'v1' or len(seg) < 2:
        raise StripeError(404, 'invalid_request_error', 'Unrecognized request URL (%s: %s)' % (m, path))
    kind, rest = seg[1], seg[2:]
    if key.startswith('pk_') and kind != 'tokens':
        raise StripeError(401, 'invalid_request_error', 'This API call cannot be made with a publishable API key.')

    if kind == 'balance':
        avail = {}
        for bt in acct.get('balance_transactions', {}).values():
            avail[bt['currency']] = avail.get(bt['currency'], 0) + bt['net']
        return reply(200, {'object': 'balance', 'livemode': '_live_' in key, 'pending': [],
                           'available': [{'amount': a, 'currency': c} for c, a in avail.items()]})

    if kind == 'tokens' and m == 'POST':
        tok = {'id': new_id('tokens'), 'object': 'token', 'livemode': '_live_' in key, 'used': False}
        if 'card' in f:
            tok.update(type='card', card=new_card(f['card']))
        elif 'pii' in f:
            tok['type'] = 'pii'
        else:
            raise StripeError(400, 'invalid_request_error', 'You must supply either a card, customer, PII data, bank account, or account legal entity to create a token.')
        return reply(200, public(put(acct, 'tokens', tok)))

    if kind == 'customers':
        return customers(acct, m, rest, q, f)
    if kind == 'payment_methods':
        return payment_methods(acct, m, rest, q, f)
    if kind == 'setup_intents':
        if m == 'POST' and not rest:
            si = put(acct, 'setup_intents', {'id': new_id('setup_intents'), 'object': 'setup_intent',
                                             'customer': f.get('customer'), 'payment_method': f.get('payment_method'),
                                             'usage': f.get('usage') or 'off_session', 'status': 'requires_confirmation',
                                             'metadata': f.get('metadata') or {}})
            if f.get('confirm') == 'true':
                confirm_setup(acct, si)
            return reply(200, public(si))
        si = find(acct, 'setup_intents', rest[0], 'setup_intent')
        if m == 'POST' and rest[1:] == ['confirm']:
            si['payment_method'] = f.get('payment_method') or si['payment_method']
            confirm_setup(acct, si)
        return reply(200, public(si))
    if kind == 'payment_intents':
        if m == 'POST' and not rest:
            return reply(200, public(create_payment_intent(acct, f)))
        if m == 'GET' and not rest:
            return reply(200, page(acct, 'payment_intents', q, lambda o: not q.get('customer') or o['customer'] == q['customer']))
        return reply(200, public(find(acct, 'payment_intents', rest[0], 'payment_intent')))
    if kind == 'charges':
        if m == 'POST' and not rest:
            source = f.get('source') or ''
            if f.get('customer'):
                cust = find(acct, 'customers', f['customer'], 'customer')
                source = source or cust.get('default_source') or ''
            ch = charge_card(acct, f, source, f.get('customer'))
            if not ch['paid']:
                raise StripeError(402, 'card_error', DECLINED[1], DECLINED[0], decline_code='generic_decline', charge=ch['id'])
            return reply(200, public(ch))
        if m == 'GET' and not rest:
            return reply(200, page(acct, 'charges', q, lambda o: not q.get('customer') or o['customer'] == q['customer']))
        return reply(200, public(find(acct, 'charges', rest[0], 'charge')))
    if kind == 'refunds':
        if m == 'POST' and not rest:
            ch = find(acct, 'charges', f.get('charge') or '', 'charge')
            left = ch['amount'] - ch['amount_refunded']
            amount = int(f.get('amount') or left)
            if not ch['paid'] or amount <= 0 or amount > left:
                raise StripeError(400, 'invalid_request_error',
                                  'Refund amount (%d) is greater than unrefunded amount on charge (%d)' % (amount, left)
                                  if ch['paid'] else 'Charge %s has no successful payment to refund.' % ch['id'],
                                  'charge_already_refunded' if ch['paid'] and left == 0 else 'amount_too_large', param='amount')
            ch['amount_refunded'] += amount
            ch['refunded'] = ch['amount_refunded'] == ch['amount']
            re_ = put(acct, 'refunds', {'id': new_id('refunds'), 'object': 'refund', 'amount': amount, 'charge': ch['id'],
                                        'currency': ch['currency'], 'status': 'succeeded', 'failure_reason': None,
                                        'metadata': f.get('metadata') or {}})
            re_['balance_transaction'] = add_balance_transaction(acct, re_['id'], 'refund', -amount, ch['currency'])['id']
            return reply(200, public(re_))
        return reply(200, public(find(acct, 'refunds', rest[0], 'refund')))
    if kind == 'payouts':
        if m == 'POST' and not rest:
            currency = (f.get('currency') or 'aud').lower()
            bts = [bt for bt in acct.get('balance_transactions', {}).values() if bt['currency'] == currency]
            unpaid = [bt for bt in bts if bt['payout'] is None and bt['type'] != 'payout']
            available = sum(bt['net'] for bt in bts)
            amount = int(f.get('amount') or 0)
            if amount <= 0 or amount > available:
                raise StripeError(400, 'invalid_request_error',
                                  'You have insufficient funds in your Stripe account for this transfer (%d available).' % available,
                                  'balance_insufficient', param='amount')
            po = put(acct, 'payouts', {'id': new_id('payouts'), 'object': 'payout', 'amount': amount, 'currency': currency,
                                       'status': 'paid', 'method': 'standard', 'metadata': f.get('metadata') or {}})
            po['arrival_date'] = po['created'] + 2 * 86400
            for bt in unpaid:
                bt['payout'] = po['id']
            po_bt = add_balance_transaction(acct, po['id'], 'payout', -amount, currency)
            po_bt['payout'] = po['id']
            po['balance_transaction'] = po_bt['id']
            return reply(200, public(po))
        if m == 'GET' and not rest:
            return reply(200, page(acct, 'payouts', q))
        return reply(200, public(find(acct, 'payouts', rest[0], 'payout')))
    if kind == 'balance_transactions':
        if m == 'GET' and not rest:
            return reply(200, page(acct, 'balance_transactions', q, lambda o: not q.get('payout') or o['payout'] == q['payout']))
        return reply(200, public(find(acct, 'balance_transactions', rest[0], 'balance transaction')))
    if kind == 'webhook_endpoints':
        if m == 'POST' and not rest:
            return reply(200, public(add_webhook(acct, f.get('url'), list((f.get('enabled_events') or {}).values()))))
        if m == 'GET' and not rest:
            return reply(200, page(acct, 'webhook_endpoints', q))
        we = find(acct, 'webhook_endpoints', rest[0], 'webhook endpoint')
        if m == 'DELETE':
            del acct['webhook_endpoints'][we['id']]
            return reply(200, {'id': we['id'], 'object': 'webhook_endpoint', 'deleted': True})
        return reply(200, public(we))
    raise StripeError(404, 'invalid_request_error', 'Unrecognized request URL (%s: /%s)' % (m, '/'.join(seg)))


def new_card(c):
    number = re.sub(r'\D', '', c.get('number') or '')
    if len(number) < 12:
        raise StripeError(402, 'card_error', 'Your card number is incorrect.', 'incorrect_number', param='number')
    brand = {'4': 'visa', '5': 'mastercard', '3': 'amex'}.get(number[0], 'unknown')
    return {'brand': brand, 'last4': number[-4:], 'exp_month': int(c.get('exp_month') or 0),
            'exp_year': int(c.get('exp_year') or 0), 'funding': 'credit', '_number': number}


def customers(acct, m, rest, q, f):
    if not rest:
        if m == 'POST':
            return reply(200, public(put(acct, 'customers', {
                'id': new_id('customers'), 'object': 'customer', 'name': f.get('name'), 'email': f.get('email'),
                'metadata': f.get('metadata') or {}, 'default_source': None, 'livemode': False})))
        return reply(200, page(acct, 'customers', q, lambda o: not q.get('email') or o['email'] == q['email']))
    if rest[0] == 'search':
        clauses = re.findall(r"(\w+(?:\['[^']*'\])?)\s*:\s*'((?:[^'\\]|\\.)*)'", q.get('query') or '')

        def match(c):
            for field, value in clauses:
                value = re.sub(r'\\(.)', r'\1', value)
                mk = re.match(r"metadata\['(.*)'\]", field)
                have = (c.get('metadata') or {}).get(mk.group(1)) if mk else c.get(field)
                if (have or '').lower() != value.lower():
                    return False
            return bool(clauses)
        data = [public(c) for c in sorted(acct.get('customers', {}).values(), key=lambda o: o['_seq'], reverse=True)
                if not c.get('deleted') and match(c)]
        return reply(200, {'object': 'search_result', 'data': data, 'has_more': False, 'next_page': None,
                           'url': '/v1/customers/search'})
    cust = find(acct, 'customers', rest[0], 'customer')
    if len(rest) > 1 and rest[1] == 'sources':
        if m == 'POST' and len(rest) == 2:
            tok = find(acct, 'tokens', f.get('source') or '', 'token')
            if tok['used'] or tok.get('type') != 'card':
                raise StripeError(400, 'invalid_request_error', 'You cannot use a Stripe token more than once: %s.' % tok['id'])
            tok['used'] = True
            card = put(acct, 'sources', dict(tok['card'], id=new_id('sources'), object='card', customer=cust['id']))
            cust['default_source'] = cust['default_source'] or card['id']
            return reply(200, public(card))
        card = find(acct, 'sources', rest[2], 'source')
        if m == 'DELETE':
            del acct['sources'][card['id']]
            if cust['default_source'] == card['id']:
                cust['default_source'] = None
            return reply(200, {'id': card['id'], 'object': 'card', 'deleted': True})
        return reply(200, public(card))
    if m == 'DELETE':
        cust.clear()
        cust.update(id=rest[0], object='customer', deleted=True, created=0, _seq=0)
        return reply(200, public(cust))
    if m == 'POST':
        if cust.get('deleted'):
            raise StripeError(404, 'invalid_request_error', "No such customer: '%s'" % rest[0], 'resource_missing')
        for k in ('name', 'email', 'default_source'):
            if k in f:
                cust[k] = f[k] or None
        cust['metadata'] = dict(cust.get('metadata') or {}, **(f.get('metadata') or {}))
    return reply(200, public(cust))


def payment_methods(acct, m, rest, q, f):
    if not rest:
        if m == 'POST':
            if (f.get('type') or 'card') != 'card':
                raise StripeError(400, 'invalid_request_error', 'Only card payment methods are served here.', param='type')
            return reply(200, public(put(acct, 'payment_methods', {
                'id': new_id('payment_methods'), 'object': 'payment_method', 'type': 'card',
                'card': new_card(f.get('card') or {}), 'customer': None, 'billing_details': f.get('billing_details') or {},
                'metadata': f.get('metadata') or {}})))
        if not q.get('customer'):
            raise StripeError(400, 'invalid_request_error', 'Missing required param: customer.', param='customer')
        return reply(200, page(acct, 'payment_methods', q, lambda o: o['customer'] == q['customer']))
    pm = find(acct, 'payment_methods', rest[0], 'PaymentMethod')
    if m == 'POST' and rest[1:] == ['attach']:
        pm['customer'] = find(acct, 'customers', f.get('customer') or '', 'customer')['id']
    elif m == 'POST' and rest[1:] == ['detach']:
        pm['customer'] = None
    return reply(200, public(pm))


def confirm_setup(acct, si):
    pm = card_of(acct, si['payment_method'] or '')[0]
    if si['customer']:
        pm['customer'] = find(acct, 'customers', si['customer'], 'customer')['id']
    si['status'] = 'succeeded'


def create_payment_intent(acct, f):
    pi = put(acct, 'payment_intents', {
        'id': new_id('payment_intents'), 'object': 'payment_intent', 'amount': int(f.get('amount') or 0),
        'currency': (f.get('currency') or 'aud').lower(), 'customer': f.get('customer'), 'description': f.get('description'),
        'payment_method': f.get('payment_method'), 'metadata': f.get('metadata') or {}, 'latest_charge': None,
        'last_payment_error': None, 'status': 'requires_confirmation' if f.get('payment_method') else 'requires_payment_method'})
    if f.get('confirm') == 'true':
        pm = card_of(acct, pi['payment_method'] or '')[0]
        if pi['customer'] and pm.get('customer') != pi['customer']:
            raise StripeError(400, 'invalid_request_error', 'The provided PaymentMethod was previously used without being '
                              'attached to a Customer, so it may not be used again.', 'payment_method_unexpected_state')
        ch = charge_card(acct, f, pi['payment_method'], pi['customer'], pi['id'])
        pi['latest_charge'] = ch['id']
        if ch['paid']:
            pi['status'] = 'succeeded'
        else:
            pi['status'] = 'requires_payment_method'
            pi['last_payment_error'] = {'type': 'card_error', 'code': DECLINED[0], 'decline_code': 'generic_decline',
                                        'message': DECLINED[1], 'charge': ch['id']}
            raise StripeError(402, 'card_error', DECLINED[1], DECLINED[0], decline_code='generic_decline',
                              charge=ch['id'], payment_intent=public(pi))
    return pi


def add_webhook(acct, url, events):
    if not url:
        raise StripeError(400, 'invalid_request_error', 'Missing required param: url.', param='url')
    return put(acct, 'webhook_endpoints', {'id': new_id('webhook_endpoints'), 'object': 'webhook_endpoint', 'url': url,
                                           'enabled_events': events or ['*'], 'status': 'enabled',
                                           'secret': 'whsec_' + uuid.uuid4().hex})


def lambda_service(req, path):
    """The link service: /links (POST {url, data, ttl} -> {key, url}), /links/<key> (GET, DELETE), and /webhooks
    (POST {stripeSk}: registers the account's checkout webhook once)."""
    seg = path.strip('/').split('/')
    if seg == ['links'] and req.method == 'POST':
        body = req.json() or {}
        if not body.get('url'):
            return reply(400, {'message': 'url is required'})
        key = uuid.uuid4().hex[:10]
        LINKS[key] = {'url': body['url'], 'data': body.get('data'), 'ttl': int(body.get('ttl') or 0), 'created': int(time.time())}
        base = 'http://%s/stripe/lambda/s/' % (req.headers.get('Host') or '127.0.0.1')
        return reply(200, {'key': key, 'url': base + key})
    if len(seg) == 2 and seg[0] in ('links', 's'):
        link = LINKS.get(seg[1])
        if link is None or time.time() > link['created'] + link['ttl'] * 86400:
            return reply(404, {'message': 'no such link'})
        if req.method == 'DELETE':
            del LINKS[seg[1]]
            return reply(200, {'key': seg[1], 'deleted': True})
        if seg[0] == 's':
            return 302, 'text/plain', link['url']
        return reply(200, dict(link, key=seg[1]))
    if seg == ['webhooks'] and req.method == 'POST':
        sk = (req.json() or {}).get('stripeSk') or ''
        if not sk.startswith('sk_'):
            return reply(400, {'message': 'stripeSk must be a secret key'})
        acct = ACCOUNTS.setdefault(sk, {})
        url = 'http://%s/stripe/lambda/events' % (req.headers.get('Host') or '127.0.0.1')
        we = next((w for w in acct.get('webhook_endpoints', {}).values() if w['url'] == url), None)
        we = we or add_webhook(acct, url, ['checkout.session.completed', 'checkout.session.expired'])
        return reply(200, {'id': we['id'], 'url': url})
    return reply(404, {'message': 'not found'})
