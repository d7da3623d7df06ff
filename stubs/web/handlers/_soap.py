"""SOAP 1.1 helpers shared by the SOAP stand-ins (eway, renvodex): read the envelope, write the answer or a fault."""
import xml.etree.ElementTree as ET
from xml.sax.saxutils import escape

SOAP = 'http://schemas.xmlsoap.org/soap/envelope/'


def local(tag):
    return tag.rsplit('}', 1)[-1]


def to_dict(el):
    kids = list(el)
    if not kids:
        return el.text or ''
    return {local(k.tag): to_dict(k) for k in kids}


def parse(body):
    """-> (operation, its namespace, body arguments, header dict merged over all header blocks)"""
    env = ET.fromstring(body)
    header = {}
    for block in env.findall('{%s}Header/*' % SOAP):
        h = to_dict(block)
        header.update(h if isinstance(h, dict) else {local(block.tag): h})
    op_el = list(env.find('{%s}Body' % SOAP))[0]
    return local(op_el.tag), op_el.tag[1:].split('}')[0], {local(k.tag): to_dict(k) for k in op_el}, header


def envelope(x):
    return '<?xml version="1.0" encoding="utf-8"?><s:Envelope xmlns:s="%s"><s:Body>%s</s:Body></s:Envelope>' % (SOAP, x)


def answer(op, ns, inner):
    return 200, 'text/xml; charset=utf-8', envelope('<%sResponse xmlns="%s">%s</%sResponse>' % (op, ns, inner, op))


def fault(message, code='Client'):
    return 500, 'text/xml; charset=utf-8', envelope(
        '<s:Fault><faultcode>s:%s</faultcode><faultstring>%s</faultstring></s:Fault>' % (code, escape(message)))


def elements(pairs):
    """<k>v</k>... for (k, v) pairs, escaping text; None values are left out."""
    return ''.join('<%s>%s</%s>' % (k, escape(str(v)), k) for k, v in pairs if v is not None)
