"""Stand-in for the eWay Managed Payments SOAP service (managedCreditCardPayment.asmx) as eWayTokenAPI's
TokenAPI client calls it: POST /eway/managedCreditCardPayment.asmx.

Credentials (eWAYHeader): eWAYCustomerID must be digits and Username and Password must be given, else the call
fails with a SOAP fault; each eWAYCustomerID has its own customers. CreateCustomer keeps the customer and card
(the card number must pass the Luhn check) and answers a new managed customer id; UpdateCustomer changes it
(a masked number with X keeps the stored card); QueryCustomer answers the stored card, masked. ProcessPayment
charges the stored card and keeps the transaction: approve/decline rule, a card number ending in an even digit is
approved, one ending in an odd digit is declined ("05,Do Not Honour"). QueryPayment lists the kept transactions
(Result 0 approved, 1 declined; TransactionDate is the day, without time).
"""
import datetime, itertools, threading, time
from handlers import _soap

PREFIX = '/eway'
LOCK = threading.Lock()
CUSTOMERS = {}     # (eWAYCustomerID, managed id) -> dict of the customer fields sent
PAYMENTS = {}      # (eWAYCustomerID, managed id) -> list of transactions
# Numbers start from the clock, so that they do not repeat what an earlier run stored.
CUSTOMER_IDS = itertools.count(int(time.time()) * 100)
TRXN = itertools.count(int(time.time()) % 100000 * 10000)
CARD_FIELDS = ('Title', 'FirstName', 'LastName', 'Country', 'CustomerRef', 'Email', 'CCNumber', 'CCNameOnCard',
               'CCExpiryMonth', 'CCExpiryYear')


def luhn_ok(number):
    digits = [int(c) for c in number if c.isdigit()]
    if len(digits) < 12 or len(digits) != len(number):
        return False
    total = 0
    for i, d in enumerate(reversed(digits)):
        if i % 2 == 1:
            d = d * 2 - 9 if d > 4 else d * 2
        total += d
    return total % 10 == 0


def masked(number):
    return number[:6] + 'X' * (len(number) - 10) + number[-4:]


def handle(req):
    op, ns, a, header = _soap.parse(req.body)
    account = (header.get('eWAYCustomerID') or '').strip()
    if not account.isdigit() or not header.get('Username') or not header.get('Password'):
        return _soap.fault('Login failed: invalid eWAYCustomerID, Username or Password')
    with LOCK:
        try:
            inner = dispatch(account, op, a)
        except LookupError as e:
            return _soap.fault(str(e))
    if inner is None:
        return _soap.fault('%s is not served by the stand-in' % op)
    return _soap.answer(op, ns, inner)


def customer(account, a):
    key = (account, (a.get('managedCustomerID') or '').strip())
    if key not in CUSTOMERS:
        raise LookupError('Invalid managedCustomerID %s' % key[1])
    return key, CUSTOMERS[key]


def dispatch(account, op, a):
    if op == 'CreateCustomer':
        number = (a.get('CCNumber') or '').strip()
        if not luhn_ok(number):
            raise LookupError('Invalid credit card number')
        mid = str(next(CUSTOMER_IDS))
        CUSTOMERS[(account, mid)] = {k: a.get(k) or '' for k in CARD_FIELDS}
        return _soap.elements([('CreateCustomerResult', mid)])
    if op == 'UpdateCustomer':
        key, c = customer(account, a)
        number = (a.get('CCNumber') or '').strip()
        if 'X' not in number and not luhn_ok(number):
            raise LookupError('Invalid credit card number')
        for k in CARD_FIELDS:
            if k != 'CCNumber' or 'X' not in number:
                c[k] = a.get(k) or ''
        return _soap.elements([('UpdateCustomerResult', 'true')])
    if op in ('QueryCustomer', 'QueryCustomerByReference'):
        if op == 'QueryCustomer':
            _, c = customer(account, a)
        else:
            c = next((c for (acc, _), c in CUSTOMERS.items() if acc == account and c['CustomerRef'] == a.get('CustomerReference')), None)
            if c is None:
                raise LookupError('Invalid CustomerReference')
        card = _soap.elements([('CCName', c['CCNameOnCard']), ('CCNumber', masked(c['CCNumber'])),
                               ('CCExpiryMonth', c['CCExpiryMonth']), ('CCExpiryYear', c['CCExpiryYear'])])
        return '<%sResult>%s</%sResult>' % (op, card, op)
    if op in ('ProcessPayment', 'ProcessPaymentWithCVN', 'ProcessPaymentWithBeagle'):
        key, c = customer(account, a)
        amount = int(a.get('amount') or 0)
        approved = amount > 0 and int(c['CCNumber'][-1]) % 2 == 0
        trxn = next(TRXN)
        text = '00,Transaction Approved' if approved else ('05,Do Not Honour' if amount > 0 else '13,Invalid Amount')
        PAYMENTS.setdefault(key, []).append({
            'TotalAmount': amount, 'Result': 0 if approved else 1, 'ResponseText': text,
            'TransactionDate': datetime.date.today().isoformat() + 'T00:00:00', 'ewayTrxnNumber': trxn,
            'invoiceReference': a.get('invoiceReference') or ''})
        resp = _soap.elements([('ewayTrxnError', text), ('ewayTrxnStatus', 'True' if approved else 'False'),
                               ('ewayTrxnNumber', trxn), ('ewayReturnAmount', amount),
                               ('ewayAuthCode', '%06d' % (trxn % 1000000) if approved else '')])
        return '<ewayResponse>%s</ewayResponse>' % resp
    if op == 'QueryPayment':
        key, _ = customer(account, a)
        rows = ''.join('<ManagedTransaction>%s</ManagedTransaction>' % _soap.elements(
            (k, t[k]) for k in ('TotalAmount', 'Result', 'ResponseText', 'TransactionDate', 'ewayTrxnNumber'))
            for t in PAYMENTS.get(key, []))
        return '<QueryPaymentResult>%s</QueryPaymentResult>' % rows
    return None
