"""Stand-ins for the outside services the portal's modules read or post to, for runs and tests.

Imported by stubs/gateways/server.py, the site's HTTP proxy: a request it gets for one of these
answers here; none leaves the machine. The portal reaches them by the hosts its code names (the
weather, quote and horoscope feeds, the billing API) or by the addresses its module settings hold
(SugarCRM .../soap.php, vTiger .../vtigerservice.php, PC Recruiter <domain>/pcrbin/...):

    weather feed     GET  /forecastrss?p=<zip or city code>   RSS, one item with the current conditions
    quote badge      GET  api.finance.yahoo.com/instrument/1.0/<symbols>/badge...   HTML for the iframe
    horoscope feed   GET  feeds.astrology.com/dailyextended   RSS, one item a sign
    billing (WHMCS)  POST .../includes/api.php                 validatelogin is refused; updateclient accepted
    SugarCRM SOAP    POST .../soap.php       create_session, contact_by_email, create_contact
    vTiger SOAP      POST .../vtigerservice.php              AddContact, AddLead, AddInvoice, AddProduct -> new id
    PC Recruiter     GET/POST <domain>/pcrbin/commwiz.exe    GetSession, CheckCandidate, WriteCandidate (XML)
    postcode lookup  GET  api.pro6pp.nl/v1/autocomplete?nl_sixpp=<code>   JSON street and city from POSTCODES

Contacts and candidates are kept in memory for the life of the process. Python 3 standard library only.
"""
import base64
import json
import re
import threading
import urllib.parse
import zlib

LOCK = threading.Lock()
STATE = {'next': 100, 'sugar': {}, 'vtiger': {}, 'pcr': {}}
SIGNS = ['Aries', 'Taurus', 'Gemini', 'Cancer', 'Leo', 'Virgo', 'Libra', 'Scorpio', 'Sagittarius',
         'Capricorn', 'Aquarius', 'Pisces']


# The postcodes the lookup knows (a Dutch postcode's six characters): street and city.
POSTCODES = {'1012JS': ('Dam', 'Amsterdam'), '3011AD': ('Coolsingel', 'Rotterdam'), '3511LX': ('Domplein', 'Utrecht')}


def pro6pp(query):
    code = query.get('nl_sixpp', [''])[0].replace(' ', '').upper()
    if code not in POSTCODES:
        return json.dumps({'status': 'error', 'error': {'message': 'nl_sixpp not found'}})
    street, city = POSTCODES[code]
    return json.dumps({'status': 'ok', 'results': [{'nl_sixpp': code, 'street': street, 'city': city}]})


def new_id():
    with LOCK:
        STATE['next'] += 1
        return str(STATE['next'])


def soap(op, value):
    return ('<?xml version="1.0" encoding="utf-8"?><SOAP-ENV:Envelope xmlns:SOAP-ENV='
            '"http://schemas.xmlsoap.org/soap/envelope/"><SOAP-ENV:Body><ns1:%sResponse>'
            '<return xsi:type="xsd:string">%s</return></ns1:%sResponse></SOAP-ENV:Body>'
            '</SOAP-ENV:Envelope>' % (op, value, op))


def field(name, text):
    m = re.search(r'<%s[^>]*>(.*?)</%s>' % (name, name), text, re.S)
    return m.group(1) if m else ''


def weather(query):
    place = query.get('p', [''])[0]
    temp = 40 + zlib.crc32(place.encode()) % 50
    desc = ('<![CDATA[<b>Current Conditions:</b><br />Fair, %d F<br /><br /><b>Forecast for %s</b><br />'
            'Sunny. High: %d Low: %d<br />]]>' % (temp, place, temp + 5, temp - 10))
    return ('<?xml version="1.0" encoding="UTF-8"?><rss version="2.0"><channel><title>Weather - %s</title>'
            '<item><title>Conditions for %s</title><description>%s</description></item></channel></rss>'
            % (place, place, desc))


def horoscopes():
    items = ''.join('<item><title>%s Daily Horoscope</title><link>http://feeds.astrology.com/%s</link>'
                    '<description>A good day for %s to finish what was started.</description></item>'
                    % (s, s.lower(), s) for s in SIGNS)
    return ('<?xml version="1.0" encoding="UTF-8"?><rss version="2.0"><channel><title>Daily Extended Horoscopes'
            '</title>%s</channel></rss>' % items)


def quotes(path):
    symbols = path.split('/')[3] if len(path.split('/')) > 3 else ''
    rows = ''.join('<tr><td>%s</td><td>%d.00</td></tr>' % (s.upper(), 10 + zlib.crc32(s.upper().encode()) % 200)
                   for s in urllib.parse.unquote(symbols).split(',') if s)
    return '<html><body><table>%s</table></body></html>' % rows


def sugarcrm(text):
    email = field('email_address', text)
    if '<mrns0:create_session>' in text:
        return soap('create_session', 'session-' + new_id())
    if '<mrns0:contact_by_email>' in text:
        with LOCK:
            known = email in STATE['sugar']
        return soap('contact_by_email', '<item><email_address xsi:type="xsd:string">%s</email_address></item>'
                    % email if known else '')
    if '<mrns0:create_contact>' in text:
        cid = new_id()
        with LOCK:
            STATE['sugar'][email] = cid
        return soap('create_contact', cid)
    return None


def vtiger(text):
    m = re.search(r'<mrns0:(Add\w+)>', text)
    if not m:
        return None
    cid = new_id()
    with LOCK:
        STATE['vtiger'][cid] = (m.group(1), field('email_address', text) or field('productname', text))
    return soap(m.group(1), cid)


def pcr(query, body):
    form = dict(query)
    form.update(urllib.parse.parse_qs(body))
    action = form.get('DoAction', [''])[0]
    if action == 'GetSession':
        return '<?xml version="1.0"?><pcr><session>PCR%s</session></pcr>' % new_id()
    if action == 'CheckCandidate':
        cid = form.get('CandidateId', [''])[0]
        with LOCK:
            known = cid in STATE['pcr']
        return '<?xml version="1.0"?><pcr><result>%d</result><status>%s</status></pcr>' % (known, 'E' if known else '')
    if action == 'WriteCandidate':
        info = form.get('caInfo', [''])[0]
        fields = base64.b64decode(info + '=' * (-len(info) % 4)).decode('utf-8', 'replace').split('|')
        if len(fields) < 4 or '@' not in fields[3]:
            return '<?xml version="1.0"?><pcr><result>0</result><error>e-mail address missing</error></pcr>'
        cid = new_id()
        with LOCK:
            STATE['pcr'][cid] = fields
        return '<?xml version="1.0"?><pcr><result>1</result><candidateid>%s</candidateid></pcr>' % cid
    return None


def whmcs(body):
    form = urllib.parse.parse_qs(body)
    if form.get('action', [''])[0] == 'updateclient':
        return '<?xml version="1.0"?><whmcsapi><result>success</result></whmcsapi>'
    return '<?xml version="1.0"?><whmcsapi><result>error</result><message>Email or Password Invalid</message></whmcsapi>'


def answer(method, url, body):
    """(status, body, content type) for a request of these services, or None for another host."""
    host = (url.hostname or '').lower()
    path = url.path
    query = urllib.parse.parse_qs(url.query)
    text = body.decode('utf-8', 'replace')
    reply = None
    if path.endswith('/forecastrss'):
        reply = weather(query)
    elif host == 'feeds.astrology.com':
        reply = horoscopes()
    elif host == 'api.pro6pp.nl':
        return 200, pro6pp(query), 'application/json'
    elif host == 'api.finance.yahoo.com' and '/badge' in path:
        return 200, quotes(path), 'text/html'
    elif path.endswith('/includes/api.php'):
        reply = whmcs(text)
    elif path.endswith('/soap.php') and method == 'POST':
        reply = sugarcrm(text)
    elif path.endswith('/vtigerservice.php') and method == 'POST':
        reply = vtiger(text)
    elif '/pcrbin/commwiz.exe' in path:
        reply = pcr(query, text)
    if reply is None:
        return None
    return 200, reply, 'text/xml'
