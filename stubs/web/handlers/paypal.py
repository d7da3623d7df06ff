"""Stand-in for PayPal Adaptive Payments (name-value API) as PayPal's clsPayPal calls it when its setting
PPEndpoint is http://127.0.0.1:8765/paypal/AdaptivePayments/ : Preapproval, PreapprovalDetails, CancelPreapproval,
Pay, PaymentDetails, ConvertCurrency. Every call needs the X-PAYPAL-SECURITY-USERID/-PASSWORD/-SIGNATURE and
X-PAYPAL-APPLICATION-ID headers.

The patient's approval page is GET /paypal/webscr?cmd=_ap-preapproval&preapprovalkey=KEY[&sender=EMAIL]: it
approves the pre-approval for that PayPal account (default sender@example.com). Approve/decline rule for Pay:
a pre-approval that is not approved, cancelled or past its end fails with 589009; a payment beyond its
maximum total or number of payments fails with 579024; a sender account whose name (before @) ends in an odd
digit cannot fund it (paymentExecStatus ERROR, payErrorList 580001); otherwise it is COMPLETED and counted on
the pre-approval. PaymentDetails answers the kept payment by trackingId or payKey (579051 when unknown).
ConvertCurrency uses the rate table below (units per US dollar).
"""
import datetime, itertools, threading, uuid
from urllib.parse import parse_qsl, quote

PREFIX = '/paypal'
LOCK = threading.Lock()
PREAPPROVALS = {}   # key -> dict
PAYMENTS = {}       # trackingId -> dict
SEQ = itertools.count(10001)
PER_USD = {'USD': 1.0, 'AUD': 1.5, 'NZD': 1.65, 'CAD': 1.36, 'EUR': 0.92, 'GBP': 0.79, 'SGD': 1.34, 'JPY': 150.0}


def now():
    return datetime.datetime.now(datetime.timezone.utc)


def stamp():
    return now().strftime('%Y-%m-%dT%H:%M:%S.%f')[:-3] + '+00:00'


def reply(pairs, ack='Success'):
    pairs = [('responseEnvelope.timestamp', stamp()), ('responseEnvelope.ack', ack),
             ('responseEnvelope.correlationId', '%x' % next(SEQ)), ('responseEnvelope.build', '1')] + pairs
    return 200, 'text/plain; charset=utf-8', '&'.join('%s=%s' % (k, quote(str(v), safe='')) for k, v in pairs)


def failure(error_id, message):
    return reply([('error(0).errorId', error_id), ('error(0).domain', 'PLATFORM'), ('error(0).severity', 'Error'),
                  ('error(0).category', 'Application'), ('error(0).message', message)], 'Failure')


def parse_date(s):
    return datetime.datetime.fromisoformat(s.replace('Z', '+00:00'))


def money(v):
    return '%.2f' % v


def handle(req):
    path = req.path.strip('/')
    with LOCK:
        if path == 'webscr':
            return approval_page(req.query)
        if not path.startswith('AdaptivePayments/'):
            return 404, 'text/plain', 'not found'
        h = req.headers
        if not all(h.get('X-PAYPAL-' + k) for k in ('SECURITY-USERID', 'SECURITY-PASSWORD', 'SECURITY-SIGNATURE', 'APPLICATION-ID')):
            return failure('520003', 'Authentication failed. API credentials are incorrect.')
        api = path.split('/', 1)[1]
        f = dict(parse_qsl(req.text(), keep_blank_values=True))
        return {'Preapproval': preapproval, 'PreapprovalDetails': preapproval_details, 'CancelPreapproval': cancel,
                'Pay': pay, 'PaymentDetails': payment_details, 'ConvertCurrency': convert}.get(
            api, lambda _: failure('580022', 'Invalid request: %s' % api))(f)


def approval_page(q):
    pa = PREAPPROVALS.get(q.get('preapprovalkey') or '')
    if q.get('cmd') != '_ap-preapproval' or pa is None:
        return 404, 'text/plain', 'No such pre-approval'
    if pa['status'] != 'ACTIVE':
        return 409, 'text/plain', 'Pre-approval %s is %s' % (pa['key'], pa['status'])
    pa['approved'], pa['sender'] = True, q.get('sender') or 'sender@example.com'
    return 200, 'text/plain', 'Pre-approval %s approved for %s' % (pa['key'], pa['sender'])


def preapproval(f):
    try:
        start, end = parse_date(f['startingDate']), parse_date(f['endingDate'])
        max_total, max_count = float(f['maxTotalAmountOfAllPayments']), int(f['maxNumberOfPayments'])
    except (KeyError, ValueError) as e:
        return failure('580001', 'Invalid request parameter: %s' % e)
    if max_total <= 0 or max_count <= 0 or end <= start:
        return failure('580001', 'Invalid request parameter: limits must be positive and endingDate after startingDate')
    key = 'PA-' + uuid.uuid4().hex[:17].upper()
    PREAPPROVALS[key] = {'key': key, 'status': 'ACTIVE', 'approved': False, 'currency': f.get('currencyCode') or 'USD',
                         'start': start, 'end': end, 'max_total': max_total, 'max_count': max_count,
                         'cur_count': 0, 'cur_amount': 0.0, 'sender': None}
    return reply([('preapprovalKey', key)])


def known(f):
    return PREAPPROVALS.get(f.get('preapprovalKey') or '')


def preapproval_details(f):
    pa = known(f)
    if pa is None:
        return failure('580022', 'Invalid request parameter: preapprovalKey %s' % f.get('preapprovalKey'))
    fmt = lambda d: d.strftime('%Y-%m-%dT%H:%M:%S.000Z')
    return reply([('approved', 'true' if pa['approved'] else 'false'), ('status', pa['status']),
                  ('currencyCode', pa['currency']), ('startingDate', fmt(pa['start'])), ('endingDate', fmt(pa['end'])),
                  ('maxNumberOfPayments', pa['max_count']), ('maxTotalAmountOfAllPayments', money(pa['max_total'])),
                  ('curPayments', pa['cur_count']), ('curPaymentsAmount', money(pa['cur_amount'])),
                  ('senderEmail', pa['sender'] or '')])


def cancel(f):
    pa = known(f)
    if pa is None:
        return failure('580022', 'Invalid request parameter: preapprovalKey %s' % f.get('preapprovalKey'))
    pa['status'] = 'CANCELED'
    return reply([])


def pay(f):
    pa = known(f)
    tracking = f.get('trackingId') or ''
    if tracking and tracking in PAYMENTS:
        return failure('580027', 'The trackingId %s has already been used' % tracking)
    if pa is None or not pa['approved'] or pa['status'] != 'ACTIVE' or pa['end'] < now():
        return failure('589009', 'The preapproval key %s has not been authorized or is no longer active' % f.get('preapprovalKey'))
    receivers = []
    for n in itertools.count():
        amount = f.get('receiverList.receiver(%d).amount' % n)
        if amount is None:
            break
        receivers.append((float(amount), f.get('receiverList.receiver(%d).email' % n) or '',
                          f.get('receiverList.receiver(%d).primary' % n) == 'true'))
    if not receivers:
        return failure('580001', 'Invalid request parameter: receiverList')
    total = receivers[0][0] if any(p for _, _, p in receivers) else sum(a for a, _, _ in receivers)
    if pa['cur_amount'] + total > pa['max_total'] + 1e-9 or pa['cur_count'] + 1 > pa['max_count']:
        return failure('579024', 'The payment exceeds the maximum total amount or number of payments of the preapproval')
    pay_key = 'AP-' + uuid.uuid4().hex[:17].upper()
    local = (pa['sender'] or '').split('@')[0]
    funded = not (local[-1:].isdigit() and int(local[-1]) % 2 == 1)
    PAYMENTS[tracking or pay_key] = {'payKey': pay_key, 'status': 'COMPLETED' if funded else 'ERROR', 'amount': total,
                                     'currency': f.get('currencyCode'), 'memo': f.get('memo'), 'preapproval': pa['key'],
                                     'trackingId': tracking}
    if not funded:
        return reply([('payKey', pay_key), ('paymentExecStatus', 'ERROR'),
                      ('payErrorList.payError(0).receiver.amount', money(receivers[0][0])),
                      ('payErrorList.payError(0).receiver.email', receivers[0][1]),
                      ('payErrorList.payError(0).error.errorId', '580001'),
                      ('payErrorList.payError(0).error.message', "The sender's account cannot fund this payment")])
    pa['cur_count'] += 1
    pa['cur_amount'] += total
    return reply([('payKey', pay_key), ('paymentExecStatus', 'COMPLETED')])


def payment_details(f):
    p = PAYMENTS.get(f.get('trackingId') or '') or next((p for p in PAYMENTS.values() if p['payKey'] == f.get('payKey')), None)
    if p is None:
        return failure('579051', 'The tracking ID %s is not present' % (f.get('trackingId') or f.get('payKey')))
    return reply([('payKey', p['payKey']), ('status', p['status']), ('trackingId', p['trackingId']),
                  ('currencyCode', p['currency']), ('memo', p['memo'] or ''), ('preapprovalKey', p['preapproval'])])


def convert(f):
    base, target = f.get('baseAmountList.currency(0).code'), f.get('convertToCurrencyList(0).currencyCode')
    try:
        amount = float(f.get('baseAmountList.currency(0).amount'))
    except (TypeError, ValueError):
        return failure('580001', 'Invalid request parameter: baseAmountList.currency(0).amount')
    if base not in PER_USD or target not in PER_USD:
        return failure('580001', 'Invalid request parameter: currency %s' % (target if base in PER_USD else base))
    value = amount / PER_USD[base] * PER_USD[target]
    p = 'estimatedAmountTable.currencyConversionList(0).'
    return reply([(p + 'baseAmount.code', base), (p + 'baseAmount.amount', money(amount)),
                  (p + 'currencyList.currency(0).code', target), (p + 'currencyList.currency(0).amount', money(value))])
