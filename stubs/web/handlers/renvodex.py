"""Stand-in for the Renvodex InterLink DataServiceEX SOAP service (live and test endpoints), as RenvoDex's
RenvodexLive and RenvodexTest call it: POST /renvodex/live/DataServiceEX.asmx and /renvodex/test/DataServiceEX.asmx.

It keeps the direct-debit authorities it is sent (Submit_DDR) per endpoint and answers from them: Get_Customer
and List_DDR* read them back, and List_SettlementPaymentsForDate settles each authority whose billing schedule
(ContractStart, then every week / fortnight / month by BillingPeriod 1 / 2 / 3, for Term payments or without
end when Term is 0) falls on the asked date. Approve/decline rule: an authority whose account (AccountNumber)
ends in an odd digit is dishonoured and settles nothing. Submit_DDR refuses an authority without a
CustomerReference, FirstName or LastName, or whose BSB/AccountNumber is not digits (Pointer 0 with errors).
Test_Connection answers from the InterLinkCredentials header: true for a client id and account id above 0 and a
password, else false; Get_Customer with such credentials answers a SOAP fault.
"""
import calendar, datetime, itertools, threading, time
from xml.sax.saxutils import escape
from handlers import _soap

PREFIX = '/renvodex'
LOCK = threading.Lock()
DDRS = {}          # (endpoint, CustomerReference) -> dict of the stDDR fields sent
SETTLED = {}       # (endpoint, CustomerReference, date) -> TransactionID, so a settlement keeps its id
# Numbers start from the clock, so that they do not repeat what an earlier run stored.
POINTER = itertools.count(int(time.time()) % 100000 * 10000)
TXN = itertools.count(int(time.time()) % 100000 * 10000)
DDR_ORDER = ['AccountType', 'Accepted', 'AccountName', 'AccountNumber', 'Address', 'AdminFee', 'BillingPeriod', 'BSB',
             'CardExpiryDate', 'ContractByValue', 'ContractStart', 'ContractValue', 'CustomerReference', 'CustomerID',
             'DOB', 'DriversLicense', 'Email', 'FFAID', 'FirstName', 'FirstPayment', 'FTA', 'LastName', 'LoginName',
             'Mobile', 'Notes', 'PayCardFee', 'Payment', 'PhoneHome', 'PhoneWork', 'PostCode', 'Rejected', 'SetupFee',
             'State', 'Suburb', 'Status', 'Term', 'UseExistingBankDetails']


def st_date(d):
    if not d:
        return '<Day>0</Day><Month>0</Month><Year>0</Year><DateValid>false</DateValid><DateValue>0001-01-01T00:00:00</DateValue>'
    return ('<Day>%d</Day><Month>%d</Month><Year>%d</Year><DateValid>true</DateValid><DateValue>%sT00:00:00</DateValue>'
            % (d.day, d.month, d.year, d.isoformat()))


def read_date(v):
    if isinstance(v, dict) and v.get('DateValid') == 'true':
        try:
            return datetime.date(int(v['Year']), int(v['Month']), int(v['Day']))
        except (KeyError, ValueError):
            return None
    return None


def add_months(d, n):
    m = d.month - 1 + n
    y, m = d.year + m // 12, m % 12 + 1
    return datetime.date(y, m, min(d.day, calendar.monthrange(y, m)[1]))


def schedule(ddr):
    """Debit dates of an authority, in order."""
    start = read_date(ddr.get('ContractStart'))
    if not start:
        return
    period, term = int(ddr.get('BillingPeriod') or 0), int(ddr.get('Term') or 0)
    for n in itertools.count():
        if term and n >= term:
            return
        if period == 1:
            yield start + datetime.timedelta(days=7 * n)
        elif period == 2:
            yield start + datetime.timedelta(days=14 * n)
        else:
            yield add_months(start, n)


def debits_on(ddr, day):
    for d in schedule(ddr):
        if d >= day:
            return d == day
    return False


def dishonoured(ddr):
    acct = (ddr.get('AccountNumber') or '').strip()
    return bool(acct) and acct[-1].isdigit() and int(acct[-1]) % 2 == 1


def ddr_xml(ddr):
    out = []
    for k in DDR_ORDER:
        v = ddr.get(k)
        if k in ('CardExpiryDate', 'ContractStart', 'DOB'):
            out.append('<%s>%s</%s>' % (k, st_date(read_date(v)), k))
        elif isinstance(v, str) and v != '':
            out.append('<%s>%s</%s>' % (k, escape(v), k))
    return '<stDDR>' + ''.join(out) + '</stDDR>'


def handle(req):
    endpoint = req.path.strip('/').split('/')[0]
    op, ns, args, creds = _soap.parse(req.body)
    with LOCK:
        inner = dispatch(endpoint, op, args, creds)
    if inner is None:
        return _soap.fault('%s is not served by the stand-in' % op)
    if inner is False:
        return _soap.fault('Invalid credentials')
    return _soap.answer(op, ns, inner)


def dispatch(endpoint, op, a, creds):
    # Mono's WCF writes the header with the data contract's field names (client_IDField, ...).
    cred = lambda n: creds.get(n) or creds.get(n[0].lower() + n[1:] + 'Field') or ''
    ok = int(cred('Client_ID') or 0) > 0 and int(cred('Account_ID') or 0) > 0 and bool(cred('Password').strip())
    if op == 'Test_Connection':
        return '<Test_ConnectionResult>%s</Test_ConnectionResult>' % ('true' if ok else 'false')
    if op == 'Submit_DDR':
        ddr = a.get('oDDR') or {}
        errors = []
        for f in ('CustomerReference', 'FirstName', 'LastName'):
            if not (ddr.get(f) or '').strip():
                errors.append((1, f, '%s is required' % f))
        for f in ('BSB', 'AccountNumber'):
            v = (ddr.get(f) or '').replace('-', '').strip()
            if v and not v.isdigit():
                errors.append((2, f, '%s must be digits' % f))
        if errors:
            xs = ''.join('<stDataError><ErrorCode>%d</ErrorCode><ErrorField>%s</ErrorField><ErrorMessage>%s</ErrorMessage></stDataError>'
                         % (c, f, escape(m)) for c, f, m in errors)
            return '<Submit_DDRResult>%s</Submit_DDRResult><Pointer>0</Pointer>' % xs
        ddr.setdefault('Status', 'Active')
        DDRS[(endpoint, ddr['CustomerReference'])] = ddr
        return '<Submit_DDRResult /><Pointer>%d</Pointer>' % next(POINTER)
    if op == 'List_DDRByReference':
        ddr = DDRS.get((endpoint, a.get('sCustomerReference') or ''))
        return '<List_DDRByReferenceResult>%s</List_DDRByReferenceResult>' % (ddr_xml(ddr) if ddr else '')
    if op == 'List_DDRByAccount':
        xs = ''.join(ddr_xml(d) for (e, _), d in sorted(DDRS.items()) if e == endpoint)
        return '<List_DDRByAccountResult>%s</List_DDRByAccountResult>' % xs
    if op == 'Get_Customer':
        if not ok:
            return False
        ddr = DDRS.get((endpoint, a.get('sCustomerReference') or ''))
        if not ddr:
            return ''
        nxt = next((d for d in schedule(ddr) if d >= datetime.date.today()), None)
        return ('<Get_CustomerResult><AccountType>%s</AccountType><Active>%s</Active><CustomerReference>%s</CustomerReference>'
                '<NextDebit>%s</NextDebit><Payment>%s</Payment></Get_CustomerResult>'
                % (ddr.get('AccountType') or 0, 'true' if nxt else 'false', escape(ddr['CustomerReference']), st_date(nxt),
                   ddr.get('Payment') or 0))
    if op == 'List_SettlementPaymentsForDate':
        day = read_date(a.get('dSettlementDate'))
        rows = []
        for (e, ref), ddr in sorted(DDRS.items()):
            if e != endpoint or not day or dishonoured(ddr) or not debits_on(ddr, day):
                continue
            txn = SETTLED.setdefault((e, ref, day), next(TXN))
            rows.append('<stSettlementPayment><CustomerReference>%s</CustomerReference><DateSettled>%s</DateSettled>'
                        '<FirstName>%s</FirstName><LastName>%s</LastName><PaymentReceived>%s</PaymentReceived>'
                        '<PaymentType>%s</PaymentType><TransactionID>%d</TransactionID></stSettlementPayment>'
                        % (escape(ref), st_date(day), escape(ddr.get('FirstName') or ''), escape(ddr.get('LastName') or ''),
                           ddr.get('Payment') or 0, 'CC' if ddr.get('AccountType') == '2' else 'DD', txn))
        return '<List_SettlementPaymentsForDateResult>%s</List_SettlementPaymentsForDateResult>' % ''.join(rows)
    return None
