#!/usr/bin/env python3
"""Stand-in for Microsoft SQL Server, for this program's runs and tests.

SQL Server cannot be had on these machines. This small server speaks the part of the TDS 7.4
protocol that System.Data.SqlClient (Mono 6.8) uses: PRELOGIN (encryption not supported),
LOGIN7 (any SQL login is accepted), transaction-manager requests, SQL batches, sp_executesql
RPC calls and attention. Each batch runs on SQLite after a light T-SQL translation; one SQLite
file per database name lives in --dir. Python 3 standard library only.

    python3 stubs/sqlserver/server.py [--port 1433] [--dir ./sqlserver-data]

Prints "READY <port>" on stdout once it listens on 127.0.0.1.
"""
import argparse
import datetime
import decimal
import os
import re
import socket
import socketserver
import sqlite3
import struct
import sys
import threading
import uuid

COLLATION = b'\x09\x04\xd0\x00\x34'  # SQL_Latin1_General_CP1_CI_AS
SERVER_NAME = 'SQLSTUB'
DATA_DIR = '.'

# ---------------------------------------------------------------------------------------------
# Errors
# ---------------------------------------------------------------------------------------------


class SqlError(Exception):
    def __init__(self, number, message, cls=16):
        Exception.__init__(self, message)
        self.number, self.message, self.cls = number, message, cls


def map_sqlite_error(e):
    """Turns a SQLite error into the error SQL Server would report."""
    m = str(e)
    g = re.match(r'no such table: (?:\w+\.)?(.+)', m)
    if g:
        return SqlError(208, "Invalid object name '%s'." % g.group(1))
    g = re.match(r'no such column: (?:.*\.)?(.+)', m)
    if g:
        return SqlError(207, "Invalid column name '%s'." % g.group(1))
    g = re.match(r'(?:table|index) "?(\w+)"? already exists', m)
    if g:
        return SqlError(2714, "There is already an object named '%s' in the database." % g.group(1))
    g = re.match(r'UNIQUE constraint failed: (\w+)\.', m)
    if g:
        return SqlError(2627, "Violation of PRIMARY KEY constraint 'PK_%s'. Cannot insert duplicate key "
                        "in object 'dbo.%s'." % (g.group(1), g.group(1)), 14)
    g = re.match(r'NOT NULL constraint failed: (\w+)\.(\w+)', m)
    if g:
        return SqlError(515, "Cannot insert the value NULL into column '%s', table '%s'; column does not "
                        "allow nulls. INSERT fails." % (g.group(2), g.group(1)))
    g = re.match(r'no such function: (\w+)', m)
    if g:
        return SqlError(195, "'%s' is not a recognized built-in function name." % g.group(1), 15)
    g = re.match(r'near "(.*)": syntax error', m, re.S)
    if g:
        return SqlError(102, "Incorrect syntax near '%s'." % g.group(1), 15)
    if 'locked' in m or 'busy' in m:
        return SqlError(1222, 'Lock request time out period exceeded.')
    return SqlError(50000, m)

# ---------------------------------------------------------------------------------------------
# Dates: stored as 'yyyy-mm-dd hh:mm:ss.fff' so that they compare and sort as dates
# ---------------------------------------------------------------------------------------------


DATE_US = re.compile(r'^\s*(\d{1,2})/(\d{1,2})/(\d{4})(?:\s+(\d{1,2}):(\d{2})(?::(\d{2})(?:\.(\d{1,7}))?)?'
                     r'\s*([AaPp][Mm])?)?\s*$')
DATE_ISO = re.compile(r'^\s*(\d{4})-(\d{1,2})-(\d{1,2})(?:[ T](\d{1,2}):(\d{2})(?::(\d{2})(?:\.(\d{1,7}))?)?)?\s*$')
CANON = re.compile(r'^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$')


def parse_date(s):
    """Parses the date strings the code sends (en-US 'M/d/yyyy h:mm:ss tt', invariant, ISO)."""
    if not isinstance(s, str):
        return None
    g = DATE_US.match(s)
    if g:
        mo, d, y, h, mi, sec, frac, ampm = g.groups()
    else:
        g = DATE_ISO.match(s)
        if not g:
            return None
        y, mo, d, h, mi, sec, frac = g.groups()
        ampm = None
    h = int(h or 0)
    if ampm:
        if not 1 <= h <= 12:
            return None
        h = h % 12 + (12 if ampm.upper() == 'PM' else 0)
    try:
        return datetime.datetime(int(y), int(mo), int(d), h, int(mi or 0), int(sec or 0),
                                 int((frac or '0').ljust(6, '0')[:6]))
    except ValueError:
        return None


def canon(dt):
    return dt.strftime('%Y-%m-%d %H:%M:%S.') + '%03d' % (dt.microsecond // 1000)


def to_dt(v):
    if v is None:
        return None
    if isinstance(v, (bytes, bytearray)):
        v = v.decode('utf-8', 'replace')
    if isinstance(v, str):
        if v.strip() == '':
            return datetime.datetime(1900, 1, 1)
        return parse_date(v)
    if isinstance(v, (int, float)):  # SQL Server: a number is days since 1900-01-01
        return datetime.datetime(1900, 1, 1) + datetime.timedelta(days=v)
    return None

# ---------------------------------------------------------------------------------------------
# SQLite functions standing in for T-SQL ones
# ---------------------------------------------------------------------------------------------


def f_now():
    return canon(datetime.datetime.now())


def f_datepart(part):
    def f(v):
        dt = to_dt(v)
        return None if dt is None else getattr(dt, part)
    return f


UNITS = {'year': 'year', 'yy': 'year', 'yyyy': 'year', 'month': 'month', 'mm': 'month', 'm': 'month',
         'day': 'day', 'dd': 'day', 'd': 'day', 'dayofyear': 'day', 'dy': 'day', 'y': 'day',
         'week': 'week', 'wk': 'week', 'ww': 'week', 'hour': 'hour', 'hh': 'hour',
         'minute': 'minute', 'mi': 'minute', 'n': 'minute', 'second': 'second', 'ss': 'second', 's': 'second',
         'quarter': 'quarter', 'qq': 'quarter', 'q': 'quarter', 'weekday': 'day', 'dw': 'day', 'w': 'day'}


def f_datediff(unit, a, b):
    a, b = to_dt(a), to_dt(b)
    if a is None or b is None:
        return None
    u = UNITS.get(unit.lower(), unit.lower())
    if u == 'year':
        return b.year - a.year
    if u == 'quarter':
        return (b.year * 4 + (b.month - 1) // 3) - (a.year * 4 + (a.month - 1) // 3)
    if u == 'month':
        return (b.year * 12 + b.month) - (a.year * 12 + a.month)
    if u == 'day':
        return (b.date() - a.date()).days
    if u == 'week':
        return ((b.date() - a.date()).days + (a.isoweekday() % 7) - (b.isoweekday() % 7)) // 7
    secs = {'hour': 3600, 'minute': 60, 'second': 1}[u]
    trunc = lambda t: int((t - datetime.datetime(1900, 1, 1)).total_seconds()) // secs
    return trunc(b) - trunc(a)


def f_dateadd(unit, n, v):
    dt = to_dt(v)
    if dt is None or n is None:
        return None
    u, n = UNITS.get(unit.lower(), unit.lower()), int(float(n))
    if u in ('year', 'quarter', 'month'):
        months = dt.month - 1 + n * {'year': 12, 'quarter': 3, 'month': 1}[u]
        y, mo = dt.year + months // 12, months % 12 + 1
        d = dt.day
        while True:
            try:
                return canon(dt.replace(year=y, month=mo, day=d))
            except ValueError:
                d -= 1
    delta = {'day': datetime.timedelta(days=n), 'week': datetime.timedelta(weeks=n),
             'hour': datetime.timedelta(hours=n), 'minute': datetime.timedelta(minutes=n),
             'second': datetime.timedelta(seconds=n)}[u]
    return canon(dt + delta)


def f_left(s, n):
    return None if s is None or n is None else str(s)[:max(int(n), 0)]


def f_right(s, n):
    return None if s is None or n is None else (str(s)[-int(n):] if int(n) > 0 else '')


def f_len(s):
    return None if s is None else len(str(s).rstrip(' '))


def f_charindex(sub, s, start=1):
    if sub is None or s is None:
        return None
    return str(s).lower().find(str(sub).lower(), max(int(start or 1), 1) - 1) + 1


def f_str(v):
    if v is None:
        return None
    if isinstance(v, float) and v == int(v) and abs(v) < 1e15:
        return str(int(v))
    return str(v)


_like_cache = {}


def like_regex(pattern, escape=None):
    key = (pattern, escape)
    r = _like_cache.get(key)
    if r is None:
        out, i, n = [], 0, len(pattern)
        while i < n:
            c = pattern[i]
            if escape and c == escape and i + 1 < n:
                out.append(re.escape(pattern[i + 1]))
                i += 2
                continue
            if c == '%':
                out.append('.*')
            elif c == '_':
                out.append('.')
            elif c == '[':
                j = pattern.find(']', i + 2 if i + 1 < n and pattern[i + 1] in '^]' else i + 1)
                if j < 0:
                    out.append(re.escape(c))  # an unclosed '[' matches nothing on SQL Server
                    out.append('(?!)')
                else:
                    body = pattern[i + 1:j]
                    neg = body.startswith('^')
                    if neg:
                        body = body[1:]
                    cls = ''.join('\\' + ch if ch in '\\]^[' else ch for ch in body)
                    out.append('[' + ('^' if neg else '') + cls + ']')
                    i = j
            else:
                out.append(re.escape(c))
            i += 1
        r = re.compile(''.join(out) + r'\Z', re.S | re.I)
        _like_cache[key] = r
    return r


def f_like(pattern, value, escape=None):
    """T-SQL LIKE: % _ [abc] [a-z] [^a], case-insensitive, trailing blanks of the value ignored."""
    if pattern is None or value is None:
        return None
    return 1 if like_regex(f_str(pattern), escape).match(f_str(value).rstrip(' ') if not str(pattern).endswith(' ') else f_str(value)) else 0


def ci_compare(a, b):
    """SQL_Latin1_General_CP1_CI_AS-like: case-insensitive, trailing blanks ignored."""
    a, b = a.rstrip(' ').casefold(), b.rstrip(' ').casefold()
    return (a > b) - (a < b)


class BigInt(int):
    pass


class Money(float):
    pass


def conv_int(b):
    if not b.strip():
        return 0
    try:
        return int(b)
    except ValueError:
        try:
            return int(float(b))
        except ValueError:
            return b.decode('utf-8', 'replace')


def conv_bigint(b):
    v = conv_int(b)
    return BigInt(v) if isinstance(v, int) else v


def conv_float(b):
    if not b.strip():
        return 0.0
    try:
        return float(b)
    except ValueError:
        return b.decode('utf-8', 'replace')


def conv_money(b):
    v = conv_float(b)
    return Money(v) if isinstance(v, float) else v


def conv_bit(b):
    s = b.decode('utf-8', 'replace').strip().lower()
    if s in ('true', 'false', ''):
        return s == 'true'
    try:
        return float(s) != 0
    except ValueError:
        return s


def conv_datetime(b):
    s = b.decode('utf-8', 'replace')
    dt = to_dt(s)
    if dt is None:
        try:
            dt = to_dt(float(s))
        except ValueError:
            return s
    return dt


for _n in ('INT', 'INTEGER', 'SMALLINT', 'TINYINT'):
    sqlite3.register_converter(_n, conv_int)
sqlite3.register_converter('BIGINT', conv_bigint)
for _n in ('FLOAT', 'REAL', 'DOUBLE'):
    sqlite3.register_converter(_n, conv_float)
for _n in ('MONEY', 'SMALLMONEY', 'DECIMAL', 'NUMERIC'):
    sqlite3.register_converter(_n, conv_money)
sqlite3.register_converter('BIT', conv_bit)
for _n in ('DATETIME', 'SMALLDATETIME', 'DATE', 'DATETIME2'):
    sqlite3.register_converter(_n, conv_datetime)


def open_db(name):
    safe = re.sub(r'[^\w.-]', '_', name or 'master').lower() or 'master'
    conn = sqlite3.connect(os.path.join(DATA_DIR, safe + '.db'), timeout=20, isolation_level=None,
                           detect_types=sqlite3.PARSE_DECLTYPES, check_same_thread=False)
    conn.execute('PRAGMA journal_mode=WAL')
    for (table,) in conn.execute("SELECT name FROM sqlite_master WHERE type='table'").fetchall():
        for row in conn.execute('PRAGMA table_info(%s)' % qi(table)).fetchall():
            note_column(row[1], (row[2] or '').split('(')[0].strip().upper() in NUMERIC_TYPES)
    conn.create_collation('NOCASE', ci_compare)
    conn.create_function('like', 2, f_like)
    conn.create_function('like', 3, lambda p, v, e: f_like(p, v, e))
    conn.create_function('tsql_now', 0, f_now)
    for part in ('year', 'month', 'day'):
        conn.create_function('tsql_' + part, 1, f_datepart(part))
    conn.create_function('tsql_datediff', 3, f_datediff)
    conn.create_function('tsql_dateadd', 3, f_dateadd)
    conn.create_function('tsql_left', 2, f_left)
    conn.create_function('tsql_right', 2, f_right)
    conn.create_function('tsql_len', 1, f_len)
    conn.create_function('tsql_charindex', 2, f_charindex)
    conn.create_function('tsql_charindex', 3, f_charindex)
    conn.create_function('tsql_str', 1, f_str)
    conn.create_function('tsql_newid', 0, lambda: str(uuid.uuid4()).upper())
    last = [None]

    def note_identity(v):
        last[0] = v
        return v
    conn.create_function('tsql_note_identity', 1, note_identity)
    conn.create_function('tsql_identity', 0, lambda: last[0])
    return conn

# ---------------------------------------------------------------------------------------------
# T-SQL -> SQLite translation
# ---------------------------------------------------------------------------------------------


TOKEN = re.compile(r"""
    (?P<ws>\s+)
  | (?P<comment>--[^\n]*|/\*.*?\*/)
  | (?P<str>[Nn]?'(?:[^']|'')*')
  | (?P<ident>\[(?:[^\]]|\]\])*\]|"(?:[^"]|"")*")
  | (?P<num>\d+(?:\.\d*)?(?:[eE][-+]?\d+)?|\.\d+)
  | (?P<word>[@#]{0,2}[^\W\d][\w@#$]*)
  | (?P<op><>|!=|>=|<=|!<|!>|\|\||[-+*/%=<>(),.;&|^~!])
""", re.S | re.X)


class Tok:
    __slots__ = ('kind', 'text', 'value')

    def __init__(self, kind, text, value=None):
        self.kind, self.text, self.value = kind, text, value

    def __repr__(self):
        return self.text

    def is_(self, *words):
        return self.kind == 'word' and self.text.lower() in words


def tokenize(sql):
    out, pos = [], 0
    while pos < len(sql):
        m = TOKEN.match(sql, pos)
        if not m:
            raise SqlError(102, "Incorrect syntax near '%s'." % sql[pos:pos + 10], 15)
        pos = m.end()
        kind, text = m.lastgroup, m.group()
        if kind in ('ws', 'comment'):
            continue
        if kind == 'str':
            body = text[text.index("'") + 1:-1].replace("''", "'")
            out.append(Tok('str', text, body))
        elif kind == 'ident':
            out.append(Tok('ident', text, text[1:-1].replace(']]', ']').replace('""', '"')))
        else:
            out.append(Tok(kind, text))
    return out


def sq(s):
    return "'" + s.replace("'", "''") + "'"


def qi(name):
    return '"' + name.replace('"', '""') + '"'


def match_paren(toks, i):
    depth = 0
    for j in range(i, len(toks)):
        if toks[j].text == '(':
            depth += 1
        elif toks[j].text == ')':
            depth -= 1
            if depth == 0:
                return j
    raise SqlError(102, "Incorrect syntax near '%s'." % toks[-1].text, 15)


def split_commas(toks):
    parts, cur, depth = [], [], 0
    for t in toks:
        if t.text == '(':
            depth += 1
        elif t.text == ')':
            depth -= 1
        if t.text == ',' and depth == 0:
            parts.append(cur)
            cur = []
        else:
            cur.append(t)
    parts.append(cur)
    return parts


STARTERS = ('select', 'insert', 'update', 'delete', 'create', 'drop', 'alter', 'truncate', 'set', 'use',
            'declare', 'exec', 'execute', 'print', 'if', 'begin', 'commit', 'rollback', 'grant')


def split_statements(toks):
    """T-SQL needs no ';' between statements: a new one starts at a statement keyword at depth 0."""
    stmts, cur, depth = [], [], 0
    for i, t in enumerate(toks):
        if t.text == ';' and depth == 0:
            if cur:
                stmts.append(cur)
            cur = []
            continue
        if depth == 0 and cur and t.kind == 'word' and t.text.lower() in STARTERS:
            first = cur[0].text.lower()
            prev = cur[-1]
            new = True
            if prev.is_('on') and t.is_('delete', 'update'):
                new = False
            elif prev.text == '(' or prev.is_('union', 'all', 'except', 'intersect', 'exists', 'not', 'for',
                                             'then', 'else', 'if', 'with', 'to', 'grant'):
                new = False
            elif t.is_('select') and first == 'insert' and not any(x.is_('values', 'select') for x in cur):
                new = False
            elif t.is_('set') and first == 'update':
                new = False
            elif first == 'if' and not any(x.is_('drop', 'create', 'alter', 'insert', 'update', 'delete') for x in cur[1:]):
                new = False
            elif first == 'if' and prev.text == ')' and t.is_('drop', 'create', 'alter', 'insert', 'update', 'delete', 'select'):
                new = False
            if new:
                stmts.append(cur)
                cur = []
        if t.text == '(':
            depth += 1
        elif t.text == ')':
            depth -= 1
        cur.append(t)
    if cur:
        stmts.append(cur)
    return stmts


TYPES = {'int': 'INT', 'integer': 'INT', 'smallint': 'SMALLINT', 'tinyint': 'TINYINT', 'bigint': 'BIGINT',
         'bit': 'BIT', 'float': 'FLOAT', 'real': 'REAL', 'money': 'MONEY', 'smallmoney': 'SMALLMONEY',
         'decimal': 'DECIMAL', 'numeric': 'NUMERIC', 'datetime': 'DATETIME', 'smalldatetime': 'SMALLDATETIME',
         'date': 'DATE', 'datetime2': 'DATETIME2', 'varchar': 'VARCHAR', 'nvarchar': 'NVARCHAR', 'char': 'CHAR',
         'nchar': 'NCHAR', 'text': 'TEXT', 'ntext': 'NTEXT', 'uniqueidentifier': 'CHAR', 'xml': 'NTEXT',
         'sysname': 'NVARCHAR', 'image': 'BLOB', 'varbinary': 'BLOB', 'binary': 'BLOB', 'timestamp': 'BLOB',
         'rowversion': 'BLOB', 'sql_variant': 'TEXT'}
TEXT_TYPES = ('VARCHAR', 'NVARCHAR', 'CHAR', 'NCHAR', 'TEXT', 'NTEXT')
NUMERIC_TYPES = ('INT', 'SMALLINT', 'TINYINT', 'BIGINT', 'BIT', 'FLOAT', 'REAL', 'MONEY', 'SMALLMONEY', 'DECIMAL', 'NUMERIC')
# Column names declared numeric (and never text) in the tables made so far: SQL Server compares '' with
# such a column as 0, so "col = ''" is sent to SQLite as "col = 0".
COLUMN_KINDS = {}


def note_column(col, numeric):
    kinds = COLUMN_KINDS.setdefault(col.lower(), set())
    kinds.add('numeric' if numeric else 'text')


def is_numeric_column(col):
    return COLUMN_KINDS.get(col.lower()) == {'numeric'}
CAST_TYPES = {'money': 'REAL', 'smallmoney': 'REAL', 'decimal': 'REAL', 'numeric': 'REAL', 'float': 'REAL',
              'real': 'REAL', 'int': 'INTEGER', 'bigint': 'INTEGER', 'smallint': 'INTEGER', 'tinyint': 'INTEGER',
              'bit': 'INTEGER', 'varchar': 'TEXT', 'nvarchar': 'TEXT', 'char': 'TEXT', 'nchar': 'TEXT',
              'text': 'TEXT', 'ntext': 'TEXT'}
TEXT_FUNCS = ('left', 'right', 'substring', 'upper', 'lower', 'ltrim', 'rtrim', 'replace')


def name_of(t):
    return t.value if t.kind == 'ident' else t.text


def is_text_expr(toks, start, end):
    """True when toks[start:end+1] is a string literal or a call known to give text."""
    t = toks[start]
    if t.kind == 'str':
        return not re.match(r'^-?\d+(\.\d+)?$', t.value)
    if end > start and t.kind == 'word' and toks[start + 1].text == '(':
        fn = t.text.lower()
        if fn in TEXT_FUNCS:
            return True
        if fn in ('cast', 'convert'):
            return any(x.kind in ('word', 'ident') and name_of(x).lower() in ('varchar', 'nvarchar', 'char', 'nchar', 'text', 'ntext')
                       for x in toks[start:end + 1])
    return False


class Translator:
    def __init__(self):
        self.params = []

    def expr(self, toks):
        """Translates one scope (a statement or the inside of parentheses); returns SQL text."""
        out, limit, i, n = [], None, 0, len(toks)
        while i < n:
            t = toks[i]
            low = t.text.lower() if t.kind == 'word' else None
            nxt = toks[i + 1] if i + 1 < n else None
            prev = toks[i - 1] if i > 0 else None
            if low == 'top' and prev is not None and prev.is_('select', 'distinct', 'all'):
                if nxt is not None and nxt.text == '(':
                    j = match_paren(toks, i + 1)
                    limit = '(' + self.expr(toks[i + 2:j]) + ')'
                    i = j + 1
                else:
                    limit = nxt.text
                    i += 2
                if i < n and toks[i].is_('percent'):
                    raise SqlError(102, "Incorrect syntax near 'PERCENT'.", 15)
                continue
            if low in ('insert', 'delete') and nxt is not None and not nxt.is_('into', 'from') and not (prev is not None and prev.is_('on')):
                out.append('INSERT INTO' if low == 'insert' else 'DELETE FROM')
                i += 1
                continue
            if low in ('dbo', 'sys') and nxt is not None and nxt.text == '.' and not (prev is not None and prev.text == '.'):
                i += 2
                continue
            if t.kind == 'ident' and t.value.lower() == 'dbo' and nxt is not None and nxt.text == '.':
                i += 2
                continue
            if t.kind == 'word' and nxt is not None and nxt.text == '(' and not (prev is not None and prev.text == '.'):
                j = match_paren(toks, i + 1)
                call = self.call(low, toks[i + 2:j])
                if call is not None:
                    out.append(call)
                    i = j + 1
                    continue
            if t.text == '(':
                j = match_paren(toks, i)
                out.append('(' + self.expr(toks[i + 1:j]) + ')')
                i = j + 1
                continue
            if t.text == '+' and self.concat_at(toks, i):
                out.append('||')
                i += 1
                continue
            if low in ('@@identity', 'scope_identity'):
                out.append('tsql_identity()')
                if nxt is not None and nxt.text == '(':
                    i += 2
                i += 1
                continue
            if low == 'getdate' or low == 'current_timestamp':
                out.append('tsql_now()')
                i += 1
                continue
            if t.kind == 'str' and t.value == '' and prev is not None and prev.text in ('=', '<>', '!=') and i >= 2 \
                    and toks[i - 2].kind in ('word', 'ident') and is_numeric_column(name_of(toks[i - 2])):
                out.append('0')
            elif t.kind == 'str':
                dt = parse_date(t.value)
                out.append(sq(canon(dt)) if dt is not None else sq(t.value))
            elif t.kind == 'ident':
                out.append(qi(t.value))
            elif t.text == '!=' or t.text == '<>':
                out.append('<>')
            elif t.text == '!<':
                out.append('>=')
            elif t.text == '!>':
                out.append('<=')
            else:
                out.append(t.text)
            i += 1
        sql = join(out)
        if limit is not None:
            sql += ' LIMIT ' + limit
        return sql

    def concat_at(self, toks, i):
        if i == 0 or i + 1 >= len(toks):
            return False
        le = i - 1
        ls = le
        if toks[le].text == ')':
            depth = 0
            for k in range(le, -1, -1):
                if toks[k].text == ')':
                    depth += 1
                elif toks[k].text == '(':
                    depth -= 1
                    if depth == 0:
                        ls = k - 1 if k > 0 and toks[k - 1].kind == 'word' else k
                        break
        rs = i + 1
        re_ = rs
        if rs + 1 < len(toks) and toks[rs].kind == 'word' and toks[rs + 1].text == '(':
            re_ = match_paren(toks, rs + 1)
        return is_text_expr(toks, ls, le) or is_text_expr(toks, rs, re_)

    def call(self, fn, args_toks):
        """Rewrites a T-SQL function call, or returns None to keep it as it is."""
        if fn in ('getdate', 'sysdatetime', 'getutcdate') and not args_toks:
            return 'tsql_now()'
        if fn in ('newid',) and not args_toks:
            return 'tsql_newid()'
        if fn == 'scope_identity':
            return 'tsql_identity()'
        if fn in ('cast',):
            k = max(idx for idx, t in enumerate(args_toks) if t.is_('as'))
            inner = self.expr(args_toks[:k])
            tname = name_of(args_toks[k + 1]).lower()
            if tname not in CAST_TYPES and tname not in TYPES:
                raise SqlError(243, 'Type %s is not a defined system type.' % name_of(args_toks[k + 1]), 16)
            return self.cast(inner, tname)
        if fn == 'convert':
            args = split_commas(args_toks)
            tname = name_of(args[0][0]).lower()
            if tname not in CAST_TYPES and tname not in TYPES:
                raise SqlError(243, 'Type %s is not a defined system type.' % name_of(args[0][0]), 16)
            return self.cast(self.expr(args[1]), tname)
        args = None
        if fn in ('year', 'month', 'day', 'datediff', 'dateadd', 'datepart', 'left', 'right', 'len', 'isnull',
                  'substring', 'charindex'):
            args = split_commas(args_toks)
        if fn in ('year', 'month', 'day') and len(args) == 1:
            return 'CAST(tsql_%s(%s) AS INTEGER)' % (fn, self.expr(args[0]))
        if fn == 'datepart' and len(args) == 2:
            u = UNITS.get(name_of(args[0][0]).lower(), '')
            if u in ('year', 'month', 'day'):
                return 'CAST(tsql_%s(%s) AS INTEGER)' % (u, self.expr(args[1]))
        if fn == 'datediff' and len(args) == 3:
            return 'CAST(tsql_datediff(%s, %s, %s) AS INTEGER)' % (
                sq(name_of(args[0][0])), self.expr(args[1]), self.expr(args[2]))
        if fn == 'dateadd' and len(args) == 3:
            return 'tsql_dateadd(%s, %s, %s)' % (sq(name_of(args[0][0])), self.expr(args[1]), self.expr(args[2]))
        if fn in ('left', 'right') and len(args) == 2:
            return '(tsql_%s(%s, %s) COLLATE NOCASE)' % (fn, self.expr(args[0]), self.expr(args[1]))
        if fn == 'len' and len(args) == 1:
            return 'tsql_len(%s)' % self.expr(args[0])
        if fn == 'isnull' and len(args) == 2:
            return '(IFNULL(%s, %s) COLLATE NOCASE)' % (self.expr(args[0]), self.expr(args[1]))
        if fn == 'substring' and len(args) == 3:
            return '(substr(%s, %s, %s) COLLATE NOCASE)' % tuple(self.expr(a) for a in args)
        if fn == 'charindex' and len(args) in (2, 3):
            return 'tsql_charindex(%s)' % ', '.join(self.expr(a) for a in args)
        return None

    def cast(self, inner, tname):
        target = CAST_TYPES.get(tname)
        if target == 'TEXT':
            return '(tsql_str(%s) COLLATE NOCASE)' % inner
        if target is not None:
            return 'CAST(%s AS %s)' % (inner, target)
        return inner

    # --- DDL -----------------------------------------------------------------------------
    def column_type(self, toks, i):
        """Reads a type at toks[i] (with (n), (n,m) or (max)); returns (sqlite type, next index)."""
        tname = name_of(toks[i]).lower()
        i += 1
        if i < len(toks) and toks[i].text == '(':
            i = match_paren(toks, i) + 1
        return TYPES.get(tname, tname.upper()), i

    def create_table(self, toks):
        # CREATE TABLE name ( defs ) [ON x] [TEXTIMAGE_ON x]
        k = next(idx for idx, t in enumerate(toks) if t.text == '(')
        name_toks = [t for t in toks[2:k] if not (name_of(t).lower() == 'dbo' or t.text == '.')]
        table = name_of(name_toks[-1])
        end = match_paren(toks, k)
        cols, extra, numeric = [], [], []
        for item in split_commas(toks[k + 1:end]):
            if not item:
                continue
            head = item[0].text.lower() if item[0].kind == 'word' else None
            if head == 'constraint':
                item = item[2:]
                head = item[0].text.lower()
            if head in ('primary', 'unique'):
                p = next(idx for idx, t in enumerate(item) if t.text == '(')
                q = match_paren(item, p)
                names = [name_of(x[0]) for x in split_commas(item[p + 1:q])]
                cols.append('%s (%s)' % ('PRIMARY KEY' if head == 'primary' else 'UNIQUE', ', '.join(qi(x) for x in names)))
                continue
            if head in ('foreign', 'check', 'index'):
                continue
            col = name_of(item[0])
            ctype, i = self.column_type(item, 1)
            parts, identity = [qi(col), ctype], None
            while i < len(item):
                t = item[i]
                low = t.text.lower() if t.kind == 'word' else ''
                if low == 'identity':
                    identity = (1, 1)
                    if i + 1 < len(item) and item[i + 1].text == '(':
                        j = match_paren(item, i + 1)
                        nums = [x for x in item[i + 2:j] if x.kind == 'num']
                        if len(nums) == 2:
                            identity = (int(nums[0].text), int(nums[1].text))
                        i = j
                elif low == 'collate':
                    i += 1
                elif low == 'not' and i + 1 < len(item) and item[i + 1].is_('null'):
                    if identity is None:
                        parts.append('NOT NULL')
                    i += 1
                elif low == 'null':
                    parts.append('NULL')
                elif low == 'constraint':
                    i += 1
                elif low == 'default':
                    if i + 1 < len(item) and item[i + 1].text == '(':
                        j = match_paren(item, i + 1)
                        parts.append('DEFAULT (' + self.expr(item[i + 2:j]) + ')')
                        i = j
                    else:
                        parts.append('DEFAULT (' + self.expr(item[i + 1:i + 2]) + ')')
                        i += 1
                elif low == 'primary':
                    parts.append('PRIMARY KEY')
                    i += 1
                elif low == 'unique':
                    parts.append('UNIQUE')
                elif low == 'references':
                    i = len(item)
                    continue
                i += 1
            if ctype in TEXT_TYPES:
                parts.append('COLLATE NOCASE')
            if ctype in NUMERIC_TYPES:
                numeric.append(col)
            note_column(col, ctype in NUMERIC_TYPES)
            cols.append(' '.join(parts))
            if ctype in ('INT', 'SMALLINT', 'TINYINT', 'BIGINT', 'BIT'):
                # SQL Server stores '' given to a number column as 0.
                for ev in ('INSERT', 'UPDATE OF %s' % qi(col)):
                    extra.append('CREATE TRIGGER %s AFTER %s ON %s FOR EACH ROW WHEN NEW.%s = \'\' BEGIN '
                                 'UPDATE %s SET %s = 0 WHERE rowid = NEW.rowid; END'
                                 % (qi('zero_%s_%s_%s' % (table, col, ev[0])), ev, qi(table), qi(col), qi(table), qi(col)))
            if identity is not None:
                seed, inc = identity
                extra.append('CREATE TRIGGER %s AFTER INSERT ON %s FOR EACH ROW WHEN NEW.%s IS NULL BEGIN '
                             'UPDATE %s SET %s = tsql_note_identity((SELECT IFNULL(MAX(%s), %d) + %d FROM %s)) WHERE rowid = NEW.rowid; END'
                             % (qi('identity_%s_%s' % (table, col)), qi(table), qi(col), qi(table), qi(col), qi(col),
                                seed - inc, inc, qi(table)))
        # SQL Server stores '' written to a numeric column as 0 (a member form that posts no PortalID).
        for event in ('INSERT', 'UPDATE') if numeric else ():
            extra.append('CREATE TRIGGER %s AFTER %s ON %s FOR EACH ROW WHEN %s BEGIN UPDATE %s SET %s WHERE rowid = NEW.rowid; END'
                         % (qi('empty_%s_%s' % (event.lower(), table)), event, qi(table),
                            ' OR '.join("NEW.%s = ''" % qi(c) for c in numeric), qi(table),
                            ', '.join("%s = CASE WHEN %s = '' THEN 0 ELSE %s END" % (qi(c), qi(c), qi(c)) for c in numeric)))
        return ['CREATE TABLE %s (%s)' % (qi(table), ', '.join(cols))] + extra

    def create_index(self, toks):
        out, i = [], 0
        while i < len(toks):
            t = toks[i]
            if t.is_('clustered', 'nonclustered'):
                i += 1
                continue
            if t.text == '(' and any(x.is_('on') for x in toks[:i]):
                j = match_paren(toks, i)
                cols = [' '.join(qi(name_of(x)) if x.kind in ('ident', 'word') and not x.is_('asc', 'desc') else x.text
                                 for x in c) for c in split_commas(toks[i + 1:j])]
                out.append('(' + ', '.join(cols) + ')')
                break
            if (t.kind == 'ident' and t.value.lower() == 'dbo') or t.is_('dbo'):
                i += 2
                continue
            out.append(qi(t.value) if t.kind == 'ident' else t.text)
            i += 1
        return [join(out)]

    def statement(self, toks):
        """Returns the list of SQLite statements for one T-SQL statement."""
        first = toks[0].text.lower() if toks[0].kind == 'word' else ''
        second = toks[1].text.lower() if len(toks) > 1 and toks[1].kind == 'word' else ''
        if first in ('set', 'use', 'print', 'grant', 'go', 'declare'):
            return []
        if first in ('begin', 'commit', 'rollback') and (len(toks) == 1 or second in ('tran', 'transaction', 'work')):
            return [{'begin': 'BEGIN', 'commit': 'COMMIT', 'rollback': 'ROLLBACK'}[first]]
        if first == 'if':
            body = next((idx for idx, t in enumerate(toks) if idx > 1 and toks[idx - 1].text == ')'
                         and t.is_('drop', 'create', 'alter', 'insert', 'update', 'delete', 'select')), None)
            cond = ' '.join(t.text for t in toks[:body or len(toks)]).lower()
            if body is not None and ('object_id' in cond or 'sysobjects' in cond or 'sys.' in cond
                                     or 'information_schema' in cond):
                rest = self.statement(toks[body:])
                neg = toks[1].is_('not')
                if rest and toks[body].is_('drop') and not neg:
                    return [re.sub(r'^DROP (\w+) ', r'DROP \1 IF EXISTS ', rest[0], flags=re.I)]
                if rest and toks[body].is_('create') and neg:
                    return [re.sub(r'^CREATE TABLE ', 'CREATE TABLE IF NOT EXISTS ', rest[0], flags=re.I)] + rest[1:]
                return []
            raise SqlError(102, "Incorrect syntax near 'IF'.", 15)
        if first == 'create' and second == 'table':
            return self.create_table(toks)
        if first == 'create' and any(t.is_('index') for t in toks[1:4]):
            return self.create_index(toks)
        if first == 'alter' and second == 'table':
            k = next((idx for idx, t in enumerate(toks) if idx > 2 and t.is_('add', 'with', 'alter', 'drop', 'check', 'nocheck')), len(toks))
            table = name_of(toks[k - 1])
            rest = toks[k:]
            while rest and rest[0].is_('with', 'check', 'nocheck'):
                rest = rest[1:]
            if rest and rest[0].is_('add') and len(rest) > 2 and not rest[1].is_('constraint', 'primary', 'foreign', 'unique', 'check', 'default'):
                out = []
                for coldef in split_commas(rest[1:]):
                    out.append('ALTER TABLE %s ADD COLUMN %s' % (qi(table), self.create_table(
                        [Tok('word', 'CREATE'), Tok('word', 'TABLE'), Tok('word', 'x'), Tok('op', '(')] + coldef + [Tok('op', ')')])[0][len('CREATE TABLE "x" ('):-1]))
                return out
            if len(rest) > 4 and rest[0].is_('add') and rest[1].is_('constraint') and rest[3].is_('default'):
                f = next((idx for idx, t in enumerate(rest) if t.is_('for')), None)
                if f is not None:
                    return [('default', table, name_of(rest[f + 1]), self.expr(rest[4:f]))]
            return []
        if first == 'drop' and second in ('constraint', 'statistics'):
            return []
        if first == 'update':  # SET T.col = ...: SQLite takes no qualifier there
            k = next((idx for idx, t in enumerate(toks) if t.is_('set')), len(toks))
            toks = toks[:k + 1] + [t for idx, t in enumerate(toks[k + 1:], k + 1)
                                   if not (idx + 3 < len(toks) and toks[idx + 1].text == '.' and toks[idx + 3].text == '='
                                           and toks[idx - 1].text in (',', 'SET', 'set', 'Set'))
                                   and not (toks[idx].text == '.' and toks[idx + 2].text == '=' and toks[idx - 2].text in (',', 'SET', 'set', 'Set'))]
        return [self.expr(toks)]


def join(parts):
    s = ''
    for p in parts:
        if s and not (s.endswith('.') or p == '.' or p == ',' or p == ')' or s.endswith('(')):
            s += ' '
        s += p
    return s


def translate(sql):
    """Returns a list of SQLite statements for a T-SQL batch."""
    out = []
    for chunk in re.split(r'(?im)^\s*GO\s*$', sql):
        for stmt in split_statements(tokenize(chunk)):
            out.extend(Translator().statement(stmt))
    return out

# ---------------------------------------------------------------------------------------------
# TDS encoding
# ---------------------------------------------------------------------------------------------


def b_varchar(s):
    b = s.encode('utf-16-le')
    return bytes([len(s)]) + b


def us_varchar(s):
    return struct.pack('<H', len(s)) + s.encode('utf-16-le')


def done(status=0, rows=0, curcmd=0xC1, token=0xFD):
    return struct.pack('<BHHQ', token, status, curcmd, rows)


def error_token(number, message, cls=16, state=1, line=1):
    body = struct.pack('<iBB', number, state, cls) + us_varchar(message) + b_varchar(SERVER_NAME) + b_varchar('') \
        + struct.pack('<i', line)
    return b'\xaa' + struct.pack('<H', len(body)) + body


def envchange(kind, new, old):
    body = bytes([kind]) + new + old
    return b'\xe3' + struct.pack('<H', len(body)) + body


DT_BASE = datetime.datetime(1900, 1, 1)


def column_kind(values):
    kinds = set()
    for v in values:
        if v is None:
            continue
        if isinstance(v, bool):
            kinds.add('bit')
        elif isinstance(v, BigInt):
            kinds.add('bigint')
        elif isinstance(v, int):
            kinds.add('int' if -2 ** 31 <= v < 2 ** 31 else 'bigint')
        elif isinstance(v, Money):
            kinds.add('money')
        elif isinstance(v, float):
            kinds.add('float')
        elif isinstance(v, datetime.datetime):
            kinds.add('datetime')
        elif isinstance(v, str) and CANON.match(v) and parse_date(v):
            kinds.add('datestr')
        else:
            kinds.add('str')
    if not kinds:
        return 'str'
    if len(kinds) == 1:
        k = kinds.pop()
        return 'datetime' if k == 'datestr' else k
    if kinds <= {'datetime', 'datestr'}:
        return 'datetime'
    if kinds <= {'int', 'bigint', 'bit'}:
        return 'bigint' if 'bigint' in kinds else 'int'
    if kinds <= {'int', 'bigint', 'bit', 'float', 'money'}:
        return 'money' if kinds <= {'int', 'bigint', 'bit', 'money'} else 'float'
    return 'str'


def as_text(v):
    if isinstance(v, datetime.datetime):
        return canon(v)
    if isinstance(v, bool):
        return '1' if v else '0'
    if isinstance(v, (bytes, bytearray)):
        return v.decode('utf-8', 'replace')
    return f_str(v)


def result_set(names, rows):
    ncols = len(names)
    kinds = [column_kind([r[c] for r in rows]) for c in range(ncols)]
    plp = [k == 'str' and any(r[c] is not None and len(as_text(r[c])) > 4000 for r in rows) for c, k in enumerate(kinds)]
    meta = bytearray(b'\x81' + struct.pack('<H', ncols))
    for c, name in enumerate(names):
        k = kinds[c]
        meta += struct.pack('<IH', 0, 0x0001 | 0x0008)
        if k == 'int':
            meta += b'\x26\x04'
        elif k == 'bigint':
            meta += b'\x26\x08'
        elif k == 'bit':
            meta += b'\x68\x01'
        elif k == 'float':
            meta += b'\x6d\x08'
        elif k == 'money':
            meta += b'\x6e\x08'
        elif k == 'datetime':
            meta += b'\x6f\x08'
        else:
            meta += b'\xe7' + (b'\xff\xff' if plp[c] else struct.pack('<H', 8000)) + COLLATION
        meta += b_varchar('' if re.search(r'[()\'"*+/|=<>,]', name or '') else name)
    out = bytearray(meta)
    for r in rows:
        out += b'\xd1'
        for c in range(ncols):
            v, k = r[c], kinds[c]
            if v is None:
                if k == 'str':
                    out += b'\xff' * 8 if plp[c] else b'\xff\xff'
                else:
                    out += b'\x00'
                continue
            if k in ('int', 'bigint'):
                v = int(v)
                out += b'\x04' + struct.pack('<i', v) if k == 'int' else b'\x08' + struct.pack('<q', v)
            elif k == 'bit':
                out += b'\x01' + (b'\x01' if v else b'\x00')
            elif k == 'float':
                out += b'\x08' + struct.pack('<d', float(v))
            elif k == 'money':
                m = int(round(float(v) * 10000))
                out += b'\x08' + struct.pack('<iI', m >> 32, m & 0xFFFFFFFF)
            elif k == 'datetime':
                dt = v if isinstance(v, datetime.datetime) else to_dt(v)
                delta = dt - DT_BASE
                ticks = int(round((delta.seconds + delta.microseconds / 1e6) * 300))
                out += b'\x08' + struct.pack('<iI', delta.days, ticks)
            else:
                b = as_text(v).encode('utf-16-le')
                if plp[c]:
                    out += struct.pack('<Q', len(b))
                    if b:
                        out += struct.pack('<I', len(b)) + b
                    out += b'\x00\x00\x00\x00'
                else:
                    out += struct.pack('<H', len(b)) + b
    return bytes(out)

# ---------------------------------------------------------------------------------------------
# RPC parameters (sp_executesql)
# ---------------------------------------------------------------------------------------------


class Reader:
    def __init__(self, data, pos=0):
        self.data, self.pos = data, pos

    def take(self, n):
        b = self.data[self.pos:self.pos + n]
        self.pos += n
        return b

    def u8(self):
        return self.take(1)[0]

    def u16(self):
        return struct.unpack('<H', self.take(2))[0]

    def u32(self):
        return struct.unpack('<I', self.take(4))[0]

    def bvarchar(self):
        n = self.u8()
        return self.take(n * 2).decode('utf-16-le')


def read_plp(r):
    total = struct.unpack('<Q', r.take(8))[0]
    if total == 0xFFFFFFFFFFFFFFFF:
        return None
    chunks = []
    while True:
        n = r.u32()
        if n == 0:
            break
        chunks.append(r.take(n))
    return b''.join(chunks)


def read_typed_value(r):
    t = r.u8()
    if t in (0x26, 0x68, 0x6D, 0x6E, 0x6F, 0x24):  # INTN BITN FLTN MONEYN DATETIMN GUID
        r.u8()
        n = r.u8()
        if n == 0:
            return None
        b = r.take(n)
        if t == 0x26:
            return int.from_bytes(b, 'little', signed=True)
        if t == 0x68:
            return 1 if b[0] else 0
        if t == 0x6D:
            return struct.unpack('<d' if n == 8 else '<f', b)[0]
        if t == 0x6E:
            if n == 4:
                return struct.unpack('<i', b)[0] / 10000.0
            hi, lo = struct.unpack('<iI', b)
            return ((hi << 32) | lo) / 10000.0
        if t == 0x6F:
            if n == 4:
                days, mins = struct.unpack('<HH', b)
                return canon(DT_BASE + datetime.timedelta(days=days, minutes=mins))
            days, ticks = struct.unpack('<iI', b)
            return canon(DT_BASE + datetime.timedelta(days=days, milliseconds=round(ticks * 10 / 3)))
        return str(uuid.UUID(bytes_le=bytes(b))).upper()
    if t in (0x6A, 0x6C):  # DECIMALN NUMERICN
        r.u8()
        r.u8()
        scale = r.u8()
        n = r.u8()
        if n == 0:
            return None
        b = r.take(n)
        v = decimal.Decimal(int.from_bytes(b[1:], 'little')).scaleb(-scale)
        return float(v if b[0] else -v)
    if t in (0xE7, 0xEF, 0xA7, 0xAF, 0xA5, 0xAD):  # (N)VARCHAR (N)CHAR VARBINARY BINARY
        maxlen = r.u16()
        if t in (0xE7, 0xEF, 0xA7, 0xAF):
            r.take(5)
        if maxlen == 0xFFFF:
            b = read_plp(r)
        else:
            n = r.u16()
            b = None if n == 0xFFFF else r.take(n)
        if b is None:
            return None
        if t in (0xE7, 0xEF):
            return b.decode('utf-16-le')
        if t in (0xA7, 0xAF):
            return b.decode('latin-1')
        return bytes(b)
    if t in (0x63, 0x23, 0x22):  # NTEXT TEXT IMAGE
        r.u32()
        if t != 0x22:
            r.take(5)
        r.take(r.u16() * 2)  # table name parts (empty for parameters)
        n = r.u8()
        if n == 0:
            return None
        r.take(n + 8)
        size = r.u32()
        b = r.take(size)
        return b.decode('utf-16-le') if t == 0x63 else (b.decode('latin-1') if t == 0x23 else bytes(b))
    if t in (0x28, 0x29, 0x2A, 0x2B):  # DATE TIME DATETIME2 DATETIMEOFFSET
        scale = 0 if t == 0x28 else r.u8()
        n = r.u8()
        if n == 0:
            return None
        b = r.take(n)
        tlen = n - 3 - (2 if t == 0x2B else 0)
        days = int.from_bytes(b[tlen:tlen + 3], 'little') if t != 0x29 else 0
        secs = int.from_bytes(b[:tlen], 'little') / 10 ** scale if t != 0x28 else 0
        dt = datetime.datetime(1, 1, 1) + datetime.timedelta(days=days, seconds=secs)
        return canon(dt)
    raise SqlError(8009, 'The parameter type 0x%02X is not supported by this stand-in.' % t)


def parse_rpc(data):
    r = Reader(data)
    total = struct.unpack('<I', data[:4])[0]
    r.pos = total
    n = r.u16()
    if n == 0xFFFF:
        proc = {10: 'sp_executesql', 12: 'sp_prepexec'}.get(r.u16(), 'sp_?')
    else:
        proc = r.take(n * 2).decode('utf-16-le')
    r.u16()  # option flags
    params = []
    while r.pos < len(data):
        if r.data[r.pos] in (0x80, 0xFF):  # batch separator
            break
        name = r.bvarchar()
        r.u8()  # status flags
        params.append((name, read_typed_value(r)))
    return proc, params

# ---------------------------------------------------------------------------------------------
# Connection handling
# ---------------------------------------------------------------------------------------------


def set_default(conn, table, col, expr):
    """ALTER TABLE t ADD CONSTRAINT c DEFAULT (x) FOR col: SQLite cannot alter a column, but a DEFAULT
    does not change the file format, so the stored CREATE TABLE text is edited (SQLite's documented way)."""
    row = conn.execute("SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE",
                       (table,)).fetchone()
    if row is None:
        raise SqlError(4902, 'Cannot find the object "%s" because it does not exist or you do not have '
                       'permissions.' % table)
    m = re.search(r'(?:\(|, )"%s" \w+' % re.escape(col), row[1], re.I)
    if m is None:
        raise SqlError(1752, "Column '%s' in table '%s' is invalid for creating a default constraint." % (col, table))
    sql = row[1][:m.end()] + ' DEFAULT (%s)' % expr + row[1][m.end():]
    version = conn.execute('PRAGMA schema_version').fetchone()[0]
    conn.execute('PRAGMA writable_schema = ON')
    conn.execute("UPDATE sqlite_master SET sql = ? WHERE type = 'table' AND name = ?", (sql, row[0]))
    conn.execute('PRAGMA schema_version = %d' % (version + 1))
    conn.execute('PRAGMA writable_schema = OFF')


class Session(socketserver.BaseRequestHandler):
    def setup(self):
        self.packet_size = 4096
        self.conn = None
        self.db_name = 'master'
        self.login_db = 'master'
        self.in_tran = False
        self.tran_id = 0
        self.spid = 51

    def recv_exact(self, n):
        buf = bytearray()
        while len(buf) < n:
            chunk = self.request.recv(n - len(buf))
            if not chunk:
                raise ConnectionError('closed')
            buf += chunk
        return bytes(buf)

    def read_message(self):
        data, mtype, status_all = bytearray(), None, 0
        while True:
            hdr = self.recv_exact(8)
            ptype, status, length = hdr[0], hdr[1], struct.unpack('>H', hdr[2:4])[0]
            data += self.recv_exact(length - 8)
            mtype = ptype if mtype is None else mtype
            status_all |= status
            if status & 0x01:
                return mtype, status_all, bytes(data)

    def send_message(self, payload, ptype=0x04):
        size = self.packet_size - 8
        pid = 1
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b'']
        out = bytearray()
        for k, chunk in enumerate(chunks):
            last = k == len(chunks) - 1
            out += struct.pack('>BBHHBB', ptype, 0x01 if last else 0x00, len(chunk) + 8, self.spid, pid % 256, 0) + chunk
            pid += 1
        self.request.sendall(bytes(out))

    def handle(self):
        try:
            while True:
                mtype, status, data = self.read_message()
                try:
                    self.dispatch(mtype, status, data)
                except (ConnectionError, OSError):
                    raise
                except Exception as e:  # keep the connection: report the fault as a server error
                    self.send_message(error_token(50000, 'Stand-in fault: %r' % e) + done(0x0002))
        except (ConnectionError, OSError):
            pass
        finally:
            self.rollback()
            if self.conn is not None:
                self.conn.close()

    def dispatch(self, mtype, status, data):
        if status & 0x18:  # RESETCONNECTION / RESETCONNECTIONSKIPTRAN
            self.reset()
        if mtype == 0x12:
            self.prelogin(data)
        elif mtype == 0x10:
            self.login(data)
        elif mtype == 0x01:
            self.batch(data)
        elif mtype == 0x0E:
            self.tran_request(data)
        elif mtype == 0x03:
            self.rpc(data)
        elif mtype == 0x06:
            self.send_message(done(0x0020))
        else:
            self.send_message(error_token(4002, 'The incoming tabular data stream (TDS) protocol stream is '
                                          'incorrect.', 16) + done(0x0002))

    def reset(self):
        self.rollback()
        if self.db_name != self.login_db:
            self.use(self.login_db)

    def rollback(self):
        if self.in_tran and self.conn is not None:
            try:
                self.conn.execute('ROLLBACK')
            except sqlite3.Error:
                pass
        self.in_tran = False

    def use(self, name):
        if self.conn is not None:
            self.conn.close()
        self.conn = open_db(name)
        self.db_name = name

    def prelogin(self, data):
        opts = [(0x00, bytes([15, 0, 0x07, 0xD0, 0, 0])), (0x01, b'\x02'), (0x02, b'\x00'),
                (0x03, b''), (0x04, b'\x00')]
        head_len = 5 * len(opts) + 1
        head, body = bytearray(), bytearray()
        for tok, val in opts:
            head += struct.pack('>BHH', tok, head_len + len(body), len(val))
            body += val
        self.send_message(bytes(head) + b'\xff' + bytes(body))

    def login(self, data):
        packet_size = struct.unpack('<I', data[8:12])[0]

        def field(off):
            ib, cch = struct.unpack('<HH', data[off:off + 4])
            return data[ib:ib + cch * 2].decode('utf-16-le')
        database = field(68) or 'master'
        try:
            self.use(database)
        except sqlite3.Error as e:
            self.send_message(error_token(4060, 'Cannot open database "%s" requested by the login. The login '
                                          'failed. (%s)' % (database, e), 11) + done(0x0002))
            return
        self.login_db = database
        if 512 <= packet_size <= 32767:
            size = packet_size
        else:
            size = 4096
        out = envchange(1, b_varchar(database), b_varchar('master'))
        out += envchange(7, bytes([5]) + COLLATION, b'\x00')
        out += envchange(4, b_varchar(str(size)), b_varchar('4096'))
        prog = b_varchar('Microsoft SQL Server')
        body = b'\x01' + bytes([0x74, 0x00, 0x00, 0x04]) + prog + bytes([15, 0, 0x07, 0xD0])
        out += b'\xad' + struct.pack('<H', len(body)) + body
        out += b'\xae\xff'
        out += done()
        self.send_message(out)
        self.packet_size = size

    def tran_request(self, data):
        total = struct.unpack('<I', data[:4])[0]
        req = struct.unpack('<H', data[total:total + 2])[0]
        if req == 5:  # BEGIN
            self.rollback()
            self.conn.execute('BEGIN')
            self.in_tran = True
            self.tran_id += 1
            desc = struct.pack('<Q', (self.spid << 32) | self.tran_id)
            self.send_message(envchange(8, b'\x08' + desc, b'\x00') + done(0, 0, 0xD4))
        elif req in (7, 8):  # COMMIT / ROLLBACK
            desc = struct.pack('<Q', (self.spid << 32) | self.tran_id)
            err = b''
            if self.in_tran:
                try:
                    self.conn.execute('COMMIT' if req == 7 else 'ROLLBACK')
                except sqlite3.Error as e:
                    self.rollback()
                    se = map_sqlite_error(e)
                    err = error_token(se.number, se.message, se.cls)
            self.in_tran = False
            body = envchange(9 if req == 7 else 10, b'\x00', b'\x08' + desc)
            self.send_message(err + body + done(0x0002 if err else 0, 0, 0xD5))
        else:
            self.send_message(done(0, 0, 0xD4))

    def batch(self, data):
        total = struct.unpack('<I', data[:4])[0] if len(data) >= 4 else 0
        if total < 4 or total > len(data):
            total = 0
        sql = data[total:].decode('utf-16-le', 'replace')
        self.run(sql, {})

    def rpc(self, data):
        try:
            proc, params = parse_rpc(data)
        except SqlError as e:
            self.send_message(error_token(e.number, e.message, e.cls) + done(0x0002))
            return
        if proc.lower() != 'sp_executesql' or not params:
            self.send_message(error_token(2812, "Could not find stored procedure '%s'." % proc) + done(0x0002))
            return
        values = {}
        for name, value in params[2:]:
            values[name.lstrip('@')] = value
        self.run(params[0][1] or '', values, rpc=True)

    def run(self, sql, params, rpc=False):
        out = bytearray()
        failed = None
        try:
            statements = translate(sql)
        except SqlError as e:
            statements, failed = [], e
        except Exception:
            statements, failed = [], SqlError(102, "Incorrect syntax near '%s'." % sql.strip()[:30], 15)
        results = []
        for st in statements:
            try:
                if isinstance(st, tuple):
                    set_default(self.conn, *st[1:])
                    results.append(('none',))
                    continue
                if st in ('BEGIN', 'COMMIT', 'ROLLBACK'):
                    self.conn.execute(st)
                    self.in_tran = st == 'BEGIN'
                    continue
                cur = self.conn.cursor()
                used = {k: v for k, v in params.items() if re.search(r'[@:$]' + re.escape(k) + r'\b', st, re.I)}
                cur.execute(st, used) if used else cur.execute(st)
                if cur.description is not None:
                    names = [d[0] for d in cur.description]
                    rows = cur.fetchall()
                    results.append(('rows', names, rows))
                elif re.match(r'\s*(INSERT|UPDATE|DELETE)\b', st, re.I):
                    results.append(('count', cur.rowcount))
                else:
                    results.append(('none',))
            except sqlite3.Error as e:
                failed = map_sqlite_error(e)
                break
            except SqlError as e:
                failed = e
                break
            except Exception as e:
                failed = SqlError(50000, str(e))
                break
        if failed is not None and self.in_tran:
            # A failed statement rolls its transaction back, so that the next writer is not blocked.
            self.conn.execute('ROLLBACK')
            self.conn.execute('BEGIN')
        for k, res in enumerate(results):
            last = k == len(results) - 1 and failed is None
            more = 0 if last else 0x0001
            token = 0xFF if rpc else 0xFD
            if res[0] == 'rows':
                out += result_set(res[1], res[2]) + done(0x0010 | more, len(res[2]), 0xC1, token)
            elif res[0] == 'count':
                out += done(0x0010 | more, res[1], 0xC3, token)
            else:
                out += done(more, 0, 0xC6, token)
        if failed is not None:
            out += error_token(failed.number, failed.message, failed.cls)
            out += done(0x0002, 0, 0xC1)
        elif not results:
            out += done(0)
        elif rpc:
            out += b'\x79' + struct.pack('<i', 0) + done(0, 0, 0xE0, 0xFE)
        self.send_message(bytes(out))


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def main():
    global DATA_DIR
    ap = argparse.ArgumentParser(description='Stand-in for Microsoft SQL Server (TDS 7.4 on SQLite).')
    ap.add_argument('--port', type=int, default=1433)
    ap.add_argument('--dir', default=os.path.join(os.getcwd(), 'sqlserver-data'))
    args = ap.parse_args()
    DATA_DIR = os.path.abspath(args.dir)
    os.makedirs(DATA_DIR, exist_ok=True)
    server = Server(('127.0.0.1', args.port), Session)
    print('READY %d' % server.server_address[1], flush=True)
    try:
        server.serve_forever()
    except KeyboardInterrupt:
        pass


if __name__ == '__main__':
    main()
