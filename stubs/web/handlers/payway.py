"""Stand-in for the PayWay credit-card API behind the Qvalent PayWay client (stubs/PayWay): POST /payway with the
client's form-encoded parameters; answers "response.name=value&..." as the client library returns it.

It keeps every capture per merchant and order number. order.type=capture charges the card: credentials
(customer.username, .password, .merchant) must be given, else the request is rejected (summaryCode 3, QA);
a card number failing the Luhn check gives 14, an expired card 54, a card.CVN given that is not 3 or 4 digits
N7 (Invalid CVN), a card ending in an odd digit is declined (05, Do Not Honour), any other card is approved (08)
with a receipt number; an order number already captured is refused (summaryCode 3, QD). order.type=query answers
the kept result of that order, or summaryCode 2 "No matching payment" when the order was never captured.
"""
import datetime, itertools, re, threading, time
from urllib.parse import parse_qsl

PREFIX = '/payway'
LOCK = threading.Lock()
ORDERS = {}        # (merchant, orderNumber) -> response dict
RECEIPTS = itertools.count(int(time.time()) * 100)  # from the clock: no repeats after a restart


def luhn_ok(number):
    if len(number) < 12 or not number.isdigit():
        return False
    total = 0
    for i, d in enumerate(int(c) for c in reversed(number)):
        total += (d * 2 - 9 if d > 4 else d * 2) if i % 2 else d
    return total % 10 == 0


def answer(r):
    text = '&'.join('response.%s=%s' % (k, v) for k, v in r.items())
    return 200, 'text/plain; charset=utf-8', text


def capture(p, now):
    number = p.get('card.PAN', '').strip()
    month, year = p.get('card.expiryMonth', ''), p.get('card.expiryYear', '')
    try:
        expired = (2000 + int(year), int(month)) < (now.year, now.month)
    except ValueError:
        expired = True
    if not luhn_ok(number):
        code, text = '14', 'Invalid card number'
    elif expired:
        code, text = '54', 'Expired card'
    elif not re.fullmatch(r'\d{3,4}', p.get('card.CVN', '000')):
        code, text = 'N7', 'Invalid CVN'
    elif int(number[-1]) % 2 == 1:
        code, text = '05', 'Do Not Honour'
    else:
        code, text = '08', 'Honour with identification'
    approved = code == '08'
    return {'summaryCode': 0 if approved else 1, 'responseCode': code, 'text': text,
            'receiptNo': next(RECEIPTS) if approved else '', 'settlementDate': now.strftime('%Y-%m-%dT00:00:00'),
            'transactionDate': now.strftime('%Y-%m-%dT%H:%M:%S'), 'cardSchemeName': 'VISA' if number[:1] == '4' else 'MASTERCARD',
            'creditGroup': 'VI/BC/MC', 'orderNumber': p.get('customer.orderNumber', ''), 'amount': p.get('order.amount', '')}


def handle(req):
    if req.method != 'POST':
        return 405, 'text/plain', 'POST only'
    p = dict(parse_qsl(req.text(), keep_blank_values=True))
    if not (p.get('customer.username') and p.get('customer.password') and p.get('customer.merchant')):
        return answer({'summaryCode': 3, 'responseCode': 'QA', 'text': 'Invalid login: username, password and merchant are required'})
    key = (p['customer.merchant'], p.get('customer.orderNumber', ''))
    with LOCK:
        if p.get('order.type') == 'capture':
            if key in ORDERS:
                return answer({'summaryCode': 3, 'responseCode': 'QD', 'text': 'Duplicate order number %s' % key[1]})
            ORDERS[key] = capture(p, datetime.datetime.now())
            return answer(ORDERS[key])
        if p.get('order.type') == 'query':
            if key not in ORDERS:
                return answer({'summaryCode': 2, 'responseCode': 'QI', 'text': 'No matching payment for order %s' % key[1]})
            return answer(ORDERS[key])
    return answer({'summaryCode': 3, 'responseCode': 'QE', 'text': 'Unknown order.type %s' % p.get('order.type')})
