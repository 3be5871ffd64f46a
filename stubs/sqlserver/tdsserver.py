#!/usr/bin/python3
"""SQL Server stand-in: a small TDS 7.x server on 127.0.0.1 that keeps each database in SQLite.

Usage: /usr/bin/python3 tdsserver.py PORT DATADIR
       /usr/bin/python3 tdsserver.py --exec DATADIR DATABASE "SQL"   (runs SQL there, e.g. to seed)

A plain stand-in for the SQL Server host the parts talk to through System.Data.SqlClient
(Python 3 standard library only). See README.md beside it for the conventions:
- each database is DATADIR/<name>.sqlite, created on first use from schema/plus/*.sql (Plus),
  schema/master/*.sql (Master) or schema/company/*.sql (any other name);
- SQL batches and sp_executesql text run on SQLite after a few T-SQL translations;
- a stored procedure is procs/<name>.sql: SQLite statements with @parameters; a SELECT whose
  columns are all named "@Name" sets the OUTPUT parameters / "@RETURN_VALUE" instead of
  sending rows;
- result columns are typed by declared column type (CREATE TABLE), by "alias [type]", or by value.
"""
import datetime
import decimal
import os
import re
import socketserver
import sqlite3
import struct
import sys
import threading

HERE = os.path.dirname(os.path.abspath(__file__))
DATADIR = None
CREATE_LOCK = threading.Lock()
COLLATION = b"\x09\x04\xd0\x00\x34"  # Latin1_General_CI_AS


# ---- typing of SQLite values: declared types become Python types the encoder knows ----
class TinyInt(int): pass
class SmallInt(int): pass
class BigInt(int): pass


DATETEXT = re.compile(r"\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")


def _num(b):
    s = b.decode()
    try:
        return int(s)
    except ValueError:
        return int(float(s))


def _date(b):
    s = b.decode()
    try:
        return datetime.datetime.fromisoformat(s.replace("T", " "))
    except ValueError:
        return s


CONVERTERS = {
    "INT": _num, "INTEGER": _num, "TINYINT": lambda b: TinyInt(_num(b)),
    "SMALLINT": lambda b: SmallInt(_num(b)), "BIGINT": lambda b: BigInt(_num(b)),
    "BIT": lambda b: bool(_num(b)), "FLOAT": lambda b: float(b), "REAL": lambda b: float(b),
    "DECIMAL": lambda b: decimal.Decimal(b.decode()), "NUMERIC": lambda b: decimal.Decimal(b.decode()),
    "MONEY": lambda b: decimal.Decimal(b.decode()), "SMALLMONEY": lambda b: decimal.Decimal(b.decode()),
    "DATETIME": _date, "DATETIME2": _date, "SMALLDATETIME": _date, "DATE": _date,
    # no converters for text columns: sqlite3 hands a zero-length value to no converter and gives
    # None, so '' would come back as NULL; their values stay plain str
    "VARBINARY": bytes, "BINARY": bytes, "IMAGE": bytes, "BLOB": bytes,
}
for _name, _conv in CONVERTERS.items():
    sqlite3.register_converter(_name, _conv)


def db_path(name):
    return os.path.join(DATADIR, name.lower() + ".sqlite")


def open_db(name):
    """Opens database `name`, creating it from the schema scripts on first use."""
    path = db_path(name)
    with CREATE_LOCK:
        if not os.path.exists(path):
            kind = name.lower() if name.lower() in ("plus", "master") else "company"
            conn = sqlite3.connect(path)
            folder = os.path.join(HERE, "schema", kind)
            for script in sorted(os.listdir(folder)) if os.path.isdir(folder) else []:
                if script.endswith(".sql"):
                    with open(os.path.join(folder, script), encoding="utf-8") as f:
                        for stmt in split_sql(f.read()):
                            run_schema(conn, stmt)
            conn.commit()
            conn.close()
            master = sqlite3.connect(db_path("master")) if kind != "master" else sqlite3.connect(path)
            master.execute("CREATE TABLE IF NOT EXISTS sysdatabases (name NVARCHAR(128) COLLATE NOCASE PRIMARY KEY)")
            master.execute("INSERT OR IGNORE INTO sysdatabases (name) VALUES (?)", (name,))
            master.commit()
            master.close()
    conn = sqlite3.connect(path, timeout=30, isolation_level=None, check_same_thread=False,
                           detect_types=sqlite3.PARSE_DECLTYPES | sqlite3.PARSE_COLNAMES)
    add_functions(conn)
    return conn


# ---- T-SQL functions and the ERP's SQL functions (dates are text 'YYYY-MM-DD hh:mm:ss.fff',
# the ERP's dates integers yyyymmdd) ----
def _dt(v):
    if v is None:
        return None
    if isinstance(v, (int, float)):  # a number is a day count from 1900-01-01, as in T-SQL
        return datetime.datetime(1900, 1, 1) + datetime.timedelta(days=v)
    s = str(v).strip().replace("T", " ")
    if re.match(r"\d{8}$", s):
        return datetime.datetime.strptime(s, "%Y%m%d")
    return datetime.datetime.fromisoformat(s[:26])


def _txt(d):
    return None if d is None else d.isoformat(" ", "milliseconds")


PARTS = {"year": "y", "yy": "y", "yyyy": "y", "quarter": "q", "qq": "q", "q": "q", "month": "m", "mm": "m", "m": "m",
         "dayofyear": "dy", "dy": "dy", "y": "dy", "day": "d", "dd": "d", "d": "d", "week": "wk", "wk": "wk", "ww": "wk",
         "weekday": "dw", "dw": "dw", "hour": "hh", "hh": "hh", "minute": "mi", "mi": "mi", "n": "mi",
         "second": "ss", "ss": "ss", "s": "ss", "millisecond": "ms", "ms": "ms"}


def _addmonths(d, n):
    y, m = divmod(d.month - 1 + n, 12)
    y += d.year
    last = (datetime.date(y + (m + 1) // 12, (m + 1) % 12 + 1, 1) - datetime.timedelta(days=1)).day
    return d.replace(year=y, month=m + 1, day=min(d.day, last))


def dateadd(part, n, v):
    d = _dt(v)
    if d is None or n is None:
        return None
    p, n = PARTS[part.lower()], int(n)
    if p in ("y", "q", "m"):
        return _txt(_addmonths(d, n * {"y": 12, "q": 3, "m": 1}[p]))
    secs = {"dy": 86400, "d": 86400, "dw": 86400, "wk": 7 * 86400, "hh": 3600, "mi": 60, "ss": 1, "ms": 0.001}[p]
    return _txt(d + datetime.timedelta(seconds=n * secs))


def datediff(part, a, b):
    a, b = _dt(a), _dt(b)
    if a is None or b is None:
        return None
    p = PARTS[part.lower()]
    if p == "y":
        return b.year - a.year
    if p == "q":
        return (b.year - a.year) * 4 + (b.month - 1) // 3 - (a.month - 1) // 3
    if p == "m":
        return (b.year - a.year) * 12 + b.month - a.month
    if p == "wk":
        return ((b.date() - datetime.date(1900, 1, 7)).days // 7) - ((a.date() - datetime.date(1900, 1, 7)).days // 7)
    if p in ("d", "dy", "dw"):
        return (b.date() - a.date()).days
    unit = {"hh": 3600, "mi": 60, "ss": 1, "ms": 0.001}[p]
    trunc = lambda d: (d - datetime.datetime(1900, 1, 1)).total_seconds() // unit
    return int(trunc(b) - trunc(a))


def datepart(part, v, datefirst=7):
    d = _dt(v)
    if d is None:
        return None
    p = PARTS[part.lower()]
    if p == "dw":
        return (d.isoweekday() - datefirst) % 7 + 1
    if p == "wk":
        jan1 = datetime.date(d.year, 1, 1)
        return ((d.date() - jan1).days + (jan1.isoweekday() - datefirst) % 7) // 7 + 1
    return {"y": d.year, "q": (d.month - 1) // 3 + 1, "m": d.month, "dy": d.timetuple().tm_yday, "d": d.day,
            "hh": d.hour, "mi": d.minute, "ss": d.second, "ms": d.microsecond // 1000}[p]


STYLES = {101: "%m/%d/%Y", 103: "%d/%m/%Y", 104: "%d.%m.%Y", 105: "%d-%m-%Y", 108: "%H:%M:%S", 112: "%Y%m%d",
          1: "%m/%d/%y", 3: "%d/%m/%y", 4: "%d.%m.%y", 5: "%d-%m-%y", 12: "%y%m%d", 23: "%Y-%m-%d", 120: "%Y-%m-%d %H:%M:%S"}


def convert(typ, v, style=None):
    """T-SQL CONVERT(type, value[, style])."""
    if v is None:
        return None
    t = typ.lower()
    if t in ("varchar", "nvarchar", "char", "nchar", "text", "ntext", "sysname"):
        if isinstance(v, str) and style is not None and DATETEXT.match(v):
            return _dt(v).strftime(STYLES.get(int(style), "%Y-%m-%d %H:%M:%S"))
        if isinstance(v, float) and v == int(v) and abs(v) < 1e15:
            return str(int(v)) if style is None else str(v)
        return str(v)
    if t in ("int", "smallint", "tinyint", "bigint"):
        return int(float(v))
    if t == "bit":
        return 1 if float(v) else 0
    if t in ("decimal", "numeric", "money", "float", "real"):
        return float(v)
    if t in ("datetime", "smalldatetime", "datetime2", "date"):
        d = _dt(v)
        return _txt(datetime.datetime(d.year, d.month, d.day) if t == "date" else d)
    return v


def godata_to_date(n):
    return None if n is None or int(n) == 0 else _txt(datetime.datetime.strptime("%08d" % int(n), "%Y%m%d"))


def date_to_godata(v):
    d = _dt(v)
    return None if d is None else d.year * 10000 + d.month * 100 + d.day


def add_functions(conn, session=None):
    f = conn.create_function
    f("DATEADD", 3, dateadd, deterministic=True)
    f("DATEDIFF", 3, datediff, deterministic=True)
    f("DATEPART", 2, lambda p, v: datepart(p, v, session.datefirst if session else 7))
    f("YEAR", 1, lambda v: datepart("yy", v), deterministic=True)
    f("MONTH", 1, lambda v: datepart("mm", v), deterministic=True)
    f("DAY", 1, lambda v: datepart("dd", v), deterministic=True)
    f("CONVERT", 2, convert, deterministic=True)
    f("CONVERT", 3, convert, deterministic=True)
    f("LEFT", 2, lambda s, n: None if s is None else str(s)[:max(int(n), 0)], deterministic=True)
    f("RIGHT", 2, lambda s, n: None if s is None else (str(s)[-int(n):] if int(n) > 0 else ""), deterministic=True)
    f("CHARINDEX", 2, lambda a, b: None if a is None or b is None else str(b).find(str(a)) + 1, deterministic=True)
    # the ERP's date functions in their plainest form: a delivery date (DConsegna) is kept as
    # yyyymmdd like any other date, and adding days to it is calendar arithmetic
    f("GoDataToDate", 1, godata_to_date, deterministic=True)
    f("DateToGoData", 1, date_to_godata, deterministic=True)
    f("GoDataToConsegna", 1, lambda n: n, deterministic=True)
    # the ERP's kind of product on a transport document (MVV), plainest form: the item's category
    f("GetTipoProdottoMvv", 1, lambda caid: (conn.execute("SELECT CodCategoria FROM Articoli WHERE CaId = ?", (caid,)).fetchone() or [None])[0])
    f("GoDataConsegnaAdd", 2, lambda n, g: None if n is None or g is None else
      (0 if int(n) == 0 else date_to_godata(dateadd("d", g, godata_to_date(n)))), deterministic=True)


def run_schema(conn, stmt):
    """Runs one schema statement; a table declared again by another part gains its new columns."""
    m = re.match(r'\s*CREATE\s+TABLE\s+IF\s+NOT\s+EXISTS\s+("?\w+"?)', stmt, re.I)
    have = conn.execute("PRAGMA table_info(%s)" % m.group(1)).fetchall() if m else []
    if not have:
        conn.execute(stmt)
        return
    conn.execute("DROP TABLE IF EXISTS temp.probe")
    conn.execute("CREATE TEMP TABLE probe" + stmt[m.end():])
    names = {c[1].lower() for c in have}
    for c in conn.execute("PRAGMA temp.table_info(probe)").fetchall():
        if c[1].lower() not in names:
            conn.execute('ALTER TABLE %s ADD COLUMN "%s" %s%s' % (m.group(1), c[1], c[2], "" if c[4] is None else " DEFAULT " + c[4]))


# ---- T-SQL text to SQLite ----
LITERAL = re.compile(r"(?<!\w)N?'(?:[^']|'')*'", re.S)
TOP = re.compile(r"\bSELECT(\s+DISTINCT)?\s+TOP\s*\(?\s*(\d+)\s*\)?", re.I)
DBPREFIX = re.compile(r'[\["]?\b(\w+)[\]"]?\s*\.\s*(?:[\["]?dbo[\]"]?)?\s*\.(?=\s*[\["\w])', re.I)
SIMPLE = [
    (re.compile(r"\bGETDATE\s*\(\s*\)", re.I), "(strftime('%Y-%m-%d %H:%M:%f','now','localtime'))"),
    (re.compile(r"\bISNULL\s*\(", re.I), "IFNULL("),
    (re.compile(r"\bLEN\s*\(", re.I), "LENGTH("),
    (re.compile(r"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", re.I), "last_insert_rowid()"),
    (re.compile(r"@@ROWCOUNT\b", re.I), "changes()"),
    (re.compile(r"\bWITH\s*\(\s*NOLOCK\s*\)|\(\s*NOLOCK\s*\)", re.I), ""),
    (re.compile(r"\bCOLLATE\s+\w+", re.I), "COLLATE NOCASE"),
    (re.compile(r"\bTRAN\b", re.I), "TRANSACTION"),
    (re.compile(r"\b(DATEADD|DATEDIFF|DATEPART)\s*\(\s*(\w+)\s*,", re.I), r"\1('\2',"),
    (re.compile(r"\bCONVERT\s*\(\s*(\w+)\s*(?:\(\s*[\w\s,]*\))?\s*,", re.I), r"CONVERT('\1',"),
    (re.compile(r"\b(LEFT|RIGHT)\s*\(", re.I), r'"\1"('),  # keywords in SQLite: called by quoted name
]
STRINGY = re.compile(r"\x00\d+\x00$|(CONVERT\('n?(var)?char|CONVERT\('text|CAST\b.*\bAS\s+n?(var)?char|L?R?TRIM|LEFT|RIGHT|SUBSTR(ING)?|REPLACE|UPPER|LOWER|IFNULL\(\x00|DATENAME)\b", re.I)
ATOM = re.compile(r"\s*(\x00\d+\x00|[\w.\"]+(?:\x01\d+\x01)?|\x01\d+\x01|\d+(?:\.\d+)?)\s*")


def concat(s):
    """T-SQL's string +: a chain of operands joined by + where one operand is a string literal or
    a string function becomes a chain joined by ||. Works from the innermost parentheses out."""
    groups = []

    def inner(m):
        groups.append(fix(m.group(1)))
        return "\x01%d\x01" % (len(groups) - 1)

    def expand(t):
        return re.sub("\x01(\\d+)\x01", lambda m: "(" + expand(groups[int(m.group(1))]) + ")", t)

    def stringy(atom):
        a = atom.strip()
        g = re.search("\x01(\\d+)\x01$", a)
        if g and "||" in groups[int(g.group(1))] and a.startswith("\x01"):
            return True
        return bool(STRINGY.match(expand(a)))

    def fix(t):
        if "+" not in t:
            return t
        out, pos = [], 0
        for m in re.finditer(r"(?:%s)(?:\+(?:%s))+" % (ATOM.pattern, ATOM.pattern), t):
            atoms = re.split(r"\+", m.group(0))
            if (m.start() == 0 or t[m.start() - 1] not in "*/%-") and any(stringy(a) for a in atoms):
                out.append(t[pos:m.start()] + "||".join(atoms))
                pos = m.end()
        return "".join(out) + t[pos:]
    while True:
        n = re.sub(r"\(([^()]*)\)", inner, s)
        if n == s:
            break
        s = n
    return expand(fix(s))


def mask(sql):
    """Replaces string literals by placeholders; returns (masked text, literals)."""
    lits = []

    def keep(m):
        lits.append(m.group(0).lstrip("N"))
        return "\x00%d\x00" % (len(lits) - 1)
    return LITERAL.sub(keep, sql), lits


def unmask(sql, lits):
    return re.sub("\x00(\\d+)\x00", lambda m: lits[int(m.group(1))], sql)


def split_sql(sql):
    """The statements of a text, without comments, split on ; outside string literals."""
    masked, lits = mask(sql)
    masked = re.sub(r"--[^\n]*|/\*.*?\*/", "", masked, flags=re.S)
    return [unmask(s, lits) for s in masked.split(";") if s.strip()]


def translate(sql, session):
    s, lits = mask(sql)
    for rx, rep in SIMPLE:
        s = rx.sub(rep, s)

    def prefix(m):
        db = m.group(1)
        if db.lower() == session.db.lower() or db.lower() == "main":
            return ""
        session.attach(db)
        return '"%s".' % db.lower()
    s = DBPREFIX.sub(prefix, s)
    if "+" in s:
        s = concat(s)
    s = re.sub(r'(?<![\w."\]])[\["]?dbo[\]"]?\s*\.', "", s, flags=re.I)
    while True:
        m = TOP.search(s)
        if not m:
            break
        depth, end = 0, len(s)
        for i in range(m.end(), len(s)):
            depth += {"(": 1, ")": -1}.get(s[i], 0)
            if depth < 0:
                end = i
                break
        s = s[:m.start()] + "SELECT" + (m.group(1) or "") + " " + s[m.end():end] + " LIMIT %s" % m.group(2) + s[end:]
    return unmask(s, lits)


# ---- TDS encoding ----
def bvarchar(s):
    b = (s or "").encode("utf-16-le")
    return bytes([len(b) // 2]) + b


def usvarchar(s):
    b = s.encode("utf-16-le")
    return struct.pack("<H", len(b) // 2) + b


def plp(data):
    if data is None:
        return b"\xff" * 8
    return struct.pack("<Q", len(data)) + (struct.pack("<I", len(data)) + data if data else b"") + b"\0\0\0\0"


def kind_of(v):
    for t, k in ((bool, "bit"), (TinyInt, "tinyint"), (SmallInt, "smallint"), (BigInt, "bigint"),
                 (int, "int"), (float, "float"), (decimal.Decimal, "decimal"),
                 (datetime.datetime, "datetime"), (bytes, "varbinary")):
        if isinstance(v, t):
            return k
    return "datetime" if DATETEXT.match(v) else "nvarchar"


def column_type(values):
    """(kind, scale) for one result column, from its non-NULL values."""
    kinds = [kind_of(v) for v in values if v is not None]
    if not kinds:
        return "nvarchar", 0
    k = kinds[0] if len(set(kinds)) == 1 or kinds[0] != "datetime" else "nvarchar"
    if k == "int" and any(abs(v) > 2147483647 for v in values if isinstance(v, int)):
        k = "bigint"
    if k in ("int", "bigint", "smallint", "tinyint") and "float" in kinds:
        k = "float"
    scale = 0
    if k == "decimal":
        scale = min(12, max([-decimal.Decimal(str(v)).as_tuple().exponent for v in values if v is not None] + [0]))
    return k, scale


INTLEN = {"tinyint": 1, "smallint": 2, "int": 4, "bigint": 8}


def type_info(kind, scale=0):
    if kind in INTLEN:
        return bytes([0x26, INTLEN[kind]])
    return {"bit": b"\x68\x01", "float": b"\x6d\x08", "datetime": b"\x6f\x08",
            "decimal": bytes([0x6a, 17, 38, scale]), "varbinary": b"\xa5\xff\xff",
            "nvarchar": b"\xe7\xff\xff" + COLLATION}[kind]


def encode(kind, scale, v):
    if kind == "nvarchar":
        if v is not None and not isinstance(v, str):
            v = v.isoformat(" ", "milliseconds") if isinstance(v, datetime.datetime) else str(v)
        return plp(None if v is None else v.encode("utf-16-le"))
    if kind == "varbinary":
        return plp(None if v is None else (v if isinstance(v, bytes) else str(v).encode()))
    if v is None:
        return b"\0"
    if kind in INTLEN:
        n = INTLEN[kind]
        return bytes([n]) + int(v).to_bytes(n, "little", signed=kind != "tinyint")
    if kind == "bit":
        return b"\x01" + (b"\x01" if v and v != "0" else b"\x00")
    if kind == "float":
        return b"\x08" + struct.pack("<d", float(v))
    if kind == "decimal":
        n = int(decimal.Decimal(str(v)).scaleb(scale).to_integral_value(decimal.ROUND_HALF_UP))
        return bytes([17, 1 if n >= 0 else 0]) + abs(n).to_bytes(16, "little")
    if kind == "datetime":
        if isinstance(v, str):
            v = datetime.datetime.fromisoformat(v.replace("T", " "))
        if not isinstance(v, datetime.datetime):
            v = datetime.datetime(v.year, v.month, v.day)
        days = (v.date() - datetime.date(1900, 1, 1)).days
        secs = v.hour * 3600 + v.minute * 60 + v.second + v.microsecond / 1e6
        ticks = min(round(secs * 300), 300 * 86400 - 1)
        return b"\x08" + struct.pack("<iI", days, ticks)
    raise ValueError(kind)


def token_done(token, status, curcmd, count):
    return struct.pack("<BHHQ", token, status, curcmd, count)


def token_envchange(kind, new, old):
    body = bytes([kind]) + new + old
    return struct.pack("<BH", 0xE3, len(body)) + body


def token_error(number, message, proc=""):
    body = struct.pack("<iBB", number, 1, 16) + usvarchar(message) + bvarchar("tdsserver") + bvarchar(proc) + struct.pack("<i", 1)
    return struct.pack("<BH", 0xAA, len(body)) + body


def result_set(names, rows):
    types = [column_type([r[i] for r in rows]) for i in range(len(names))]
    out = bytearray(struct.pack("<BH", 0x81, len(names)))
    for name, (kind, scale) in zip(names, types):
        out += struct.pack("<IH", 0, 0x0001) + type_info(kind, scale) + bvarchar(name)
    for r in rows:
        out += b"\xd1" + b"".join(encode(k, s, v) for (k, s), v in zip(types, r))
    return bytes(out)


# ---- TDS decoding of RPC parameters ----
FIXED = {0x30: 1, 0x32: 1, 0x34: 2, 0x38: 4, 0x7F: 8, 0x3A: 4, 0x3B: 4, 0x3C: 8, 0x3D: 8, 0x3E: 8, 0x7A: 4, 0x1F: 0}
BYTELEN = {0x24, 0x26, 0x37, 0x3F, 0x68, 0x6A, 0x6C, 0x6D, 0x6E, 0x6F, 0x2F, 0x27, 0x2D, 0x25}
USHORTLEN = {0xA5, 0xA7, 0xAD, 0xAF, 0xE7, 0xEF}
CHARTYPES = {0xA7, 0xAF, 0xE7, 0xEF, 0x23, 0x63, 0x2F, 0x27}
UNICODE = {0xE7, 0xEF, 0x63}


def read_typeinfo(buf, p):
    t = buf[p]
    p += 1
    info = {"type": t, "max": 0}
    if t in FIXED:
        info["max"] = FIXED[t]
    elif t in BYTELEN:
        info["max"] = buf[p]
        p += 1
        if t in (0x37, 0x3F, 0x6A, 0x6C):
            info["prec"], info["scale"] = buf[p], buf[p + 1]
            p += 2
    elif t in USHORTLEN:
        info["max"] = struct.unpack_from("<H", buf, p)[0]
        p += 2
    elif t in (0x22, 0x23, 0x63):
        info["max"] = struct.unpack_from("<I", buf, p)[0]
        p += 4
    elif t in (0x29, 0x2A, 0x2B):
        info["scale"] = buf[p]
        p += 1
    elif t != 0x28:
        raise ValueError("type 0x%02x not supported" % t)
    if t in CHARTYPES:
        p += 5
    return info, p


def read_value(buf, p, info):
    t = info["type"]
    if t in FIXED:
        n = FIXED[t]
    elif t in USHORTLEN and info["max"] == 0xFFFF:
        total = struct.unpack_from("<Q", buf, p)[0]
        p += 8
        if total == 0xFFFFFFFFFFFFFFFF:
            return None, p
        data = b""
        while True:
            n = struct.unpack_from("<I", buf, p)[0]
            p += 4
            if n == 0:
                break
            data += buf[p:p + n]
            p += n
        return convert_in(t, info, data), p
    elif t in USHORTLEN:
        n = struct.unpack_from("<H", buf, p)[0]
        p += 2
        if n == 0xFFFF:
            return None, p
    elif t in (0x22, 0x23, 0x63):
        n = struct.unpack_from("<I", buf, p)[0]
        p += 4
        if n == 0xFFFFFFFF:
            return None, p
    else:
        n = buf[p]
        p += 1
        if n == 0:
            return None, p
    return convert_in(t, info, buf[p:p + n]), p + n


def convert_in(t, info, data):
    """A parameter's TDS bytes as the Python value bound into SQLite."""
    if t in UNICODE:
        return data.decode("utf-16-le")
    if t in CHARTYPES:
        return data.decode("cp1252")
    if t in (0xA5, 0xAD, 0x22, 0x25, 0x2D):
        return bytes(data)
    if t in (0x30, 0x34, 0x38, 0x7F, 0x26):
        return int.from_bytes(data, "little", signed=len(data) > 1)
    if t in (0x32, 0x68):
        return data[0]
    if t in (0x3B, 0x3E, 0x6D):
        return struct.unpack("<f" if len(data) == 4 else "<d", data)[0]
    if t in (0x37, 0x3F, 0x6A, 0x6C):
        v = decimal.Decimal(int.from_bytes(data[1:], "little")).scaleb(-info["scale"])
        v = v if data[0] else -v
        return int(v) if info["scale"] == 0 else float(v)
    if t in (0x3C, 0x7A, 0x6E):
        n = int.from_bytes(data[4:] + data[:4], "little", signed=True) if len(data) == 8 else int.from_bytes(data, "little", signed=True)
        return float(decimal.Decimal(n).scaleb(-4))
    base = datetime.datetime(1900, 1, 1)
    if t in (0x3A, 0x3D, 0x6F):
        if len(data) == 4:
            d, m = struct.unpack("<HH", data)
            v = base + datetime.timedelta(days=d, minutes=m)
        else:
            d, ticks = struct.unpack("<iI", data)
            v = base + datetime.timedelta(days=d, milliseconds=round(ticks * 10 / 3))
        return v.isoformat(" ", "milliseconds")
    if t in (0x28, 0x29, 0x2A, 0x2B):
        date, secs = None, None
        if t != 0x29:
            dpos = 0 if t == 0x28 else len(data) - 3 - (2 if t == 0x2B else 0)
            date = datetime.date(1, 1, 1) + datetime.timedelta(days=int.from_bytes(data[dpos:dpos + 3], "little"))
        if t != 0x28:
            tlen = {0: 3, 1: 3, 2: 3, 3: 4, 4: 4}.get(info["scale"], 5)
            secs = int.from_bytes(data[:tlen], "little") / 10 ** info["scale"]
        if t == 0x29:
            return str(datetime.timedelta(seconds=secs))
        if t == 0x28:
            return date.isoformat()
        return (datetime.datetime.combine(date, datetime.time()) + datetime.timedelta(seconds=secs)).isoformat(" ", "milliseconds")
    if t == 0x24:
        b = bytes(data)
        return "%08X-%04X-%04X-%s-%s" % (int.from_bytes(b[0:4], "little"), int.from_bytes(b[4:6], "little"),
                                         int.from_bytes(b[6:8], "little"), b[8:10].hex().upper(), b[10:].hex().upper())
    raise ValueError("type 0x%02x not supported" % t)


def out_kind(info):
    """The result kind an OUTPUT parameter is sent back as, from the type the client declared."""
    t = info["type"]
    if t in (0x30, 0x34, 0x38, 0x7F, 0x26):
        return {1: "tinyint", 2: "smallint", 4: "int", 8: "bigint"}[info["max"]], 0
    if t in (0x32, 0x68):
        return "bit", 0
    if t in (0x3B, 0x3E, 0x6D):
        return "float", 0
    if t in (0x37, 0x3F, 0x6A, 0x6C):
        return "decimal", info["scale"]
    if t in (0x3C, 0x7A, 0x6E):
        return "decimal", 4
    if t in (0x3A, 0x3D, 0x6F, 0x28, 0x2A):
        return "datetime", 0
    if t in (0xA5, 0xAD, 0x22):
        return "varbinary", 0
    return "nvarchar", 0


def has_proc(name):
    return os.path.exists(os.path.join(HERE, "procs", name.split(".")[-1].strip('[]"') + ".sql")) or \
        (name.split(".")[-1].strip('[]"').lower() + ".sql") in (f.lower() for f in os.listdir(os.path.join(HERE, "procs")))


# ---- sessions ----
class Failure(Exception):
    def __init__(self, number, message):
        super().__init__(message)
        self.number = number


class Session:
    def __init__(self):
        self.db = "master"
        self.datefirst = 7
        self.conn = open_db("master")
        add_functions(self.conn, self)
        self.attached = set()

    def use(self, name):
        conn = open_db(name)
        add_functions(conn, self)
        self.conn.close()
        self.conn, self.db, self.attached = conn, name, set()

    def attach(self, name):
        if name.lower() not in self.attached:
            open_db(name).close()
            self.conn.execute("ATTACH DATABASE ? AS \"%s\"" % name.lower(), (db_path(name),))
            self.attached.add(name.lower())

    def run(self, sql, params, inproc, outputs, out):
        """Runs statements, adding their tokens to out; outputs collects "@Name" values (lower-case keys)."""
        for stmt in split_sql(sql):
            m = re.match(r"\s*USE\s+\[?(\w+)\]?\s*$", stmt, re.I)
            if m:
                self.use(m.group(1))
                out += token_envchange(1, bvarchar(m.group(1)), bvarchar(self.db))
                continue
            while re.match(r"\s*SET\s", stmt, re.I):  # SET lines (NOCOUNT, DATEFIRST ...) are skipped
                first, _, stmt = stmt.lstrip().partition("\n")
                m = re.match(r"SET\s+DATEFIRST\s+(\d+)", first, re.I)
                if m:
                    self.datefirst = int(m.group(1))
            if not stmt.strip():
                continue
            m = re.match(r"\s*(?:EXEC(?:UTE)?\s+)?([\w\[\]]+(?:\.[\w\[\]]*)*)(\s+[^;]*)?$", stmt, re.I | re.S)
            if m and (re.match(r"\s*EXEC", stmt, re.I) or has_proc(m.group(1))):
                # a batch naming a procedure (EXEC name, or the name first), with its arguments
                # by position (as the procedure file's "PARAMS: @A, @B" line names them) or by name
                args, lits = mask(m.group(2) or "")
                values = {}
                for i, a in enumerate(x.strip() for x in args.split(",") if x.strip()):
                    n, _, v = a.rpartition("=")
                    v = unmask(v.strip(), lits)
                    v = v[1:-1].replace("''", "'") if v.startswith("'") else (None if v.upper() == "NULL" else float(v) if "." in v else int(v))
                    values[n.strip().lstrip("@").lower() if n else i] = v
                self.run_proc(m.group(1), values, inproc, outputs, out)
                continue
            s = translate(stmt, self)
            names = {}
            for n in re.findall(r"(?<![@\w])[@:$](\w+)", s):
                names[n] = params.get(n.lower())
            try:
                cur = self.conn.execute(s, names)
                rows = cur.fetchall() if cur.description else None
            except sqlite3.Error as e:
                raise Failure(50000, "%s (%s)" % (e, s.strip()[:300]))
            token = 0xFF if inproc else 0xFD
            if rows is not None:
                cols = [d[0] for d in cur.description]
                if all(c.startswith("@") for c in cols):
                    for c, v in zip(cols, rows[0] if rows else [None] * len(cols)):
                        outputs[c.lower()] = v
                    continue
                out += result_set(cols, rows) + token_done(token, 0x11, 0xC1, len(rows))
            else:
                verb = stmt.split()[0].upper()
                curcmd = {"INSERT": 0xC3, "DELETE": 0xC4, "UPDATE": 0xC5}.get(verb, 0)
                out += token_done(token, 0x11 if curcmd else 0x01, curcmd, max(cur.rowcount, 0))

    def batch(self, sql):
        out = bytearray()
        try:
            self.run(sql, {}, False, {}, out)
            return bytes(out) + token_done(0xFD, 0, 0, 0)
        except Failure as e:
            return bytes(out) + token_error(e.number, str(e)) + token_done(0xFD, 0x02, 0, 0)

    def run_proc(self, name, values, inproc, outputs, out):
        """Runs procs/<name>.sql (in database Db for Db.dbo.name)."""
        parts = [p.strip('[]"') for p in name.split(".")]
        proc = parts[-1]
        scripts = {f.lower(): f for f in os.listdir(os.path.join(HERE, "procs"))}
        if proc.lower() + ".sql" not in scripts:
            raise Failure(2812, "Could not find stored procedure '%s'." % proc)
        with open(os.path.join(HERE, "procs", scripts[proc.lower() + ".sql"]), encoding="utf-8") as f:
            text = f.read()
        declared = re.search(r"PARAMS:\s*(@\w+(?:\s*,\s*@\w+)*)", text)
        for i, n in enumerate(re.findall(r"@(\w+)", declared.group(1)) if declared else []):
            if i in values:
                values[n.lower()] = values.pop(i)
        current = self.db
        if len(parts) == 3 and parts[0] and parts[0].lower() != current.lower():
            self.use(parts[0])
        try:
            self.run(text, values, inproc, outputs, out)
        finally:
            if self.db != current:
                self.use(current)

    def rpc(self, name, params):
        """params: list of (name, value, is_output, typeinfo)."""
        parts = [p.strip('[]"') for p in name.split(".")]
        proc = parts[-1]
        values = {n.lstrip("@").lower(): v for n, v, o, i in params}
        outputs, out = {}, bytearray()
        try:
            if proc.lower() == "sp_executesql":
                sql = params[0][1]
                values = {n.lstrip("@").lower(): v for n, v, o, i in params[2:]}
                self.run(sql, values, True, outputs, out)
            else:
                self.run_proc(name, values, True, outputs, out)
        except Failure as e:
            return bytes(out) + token_error(e.number, str(e), proc) + token_done(0xFE, 0x02, 0, 0)
        ret = outputs.get("@return_value") or 0
        out += struct.pack("<Bi", 0x79, int(ret))
        for ordinal, (n, v, is_out, info) in enumerate(params):
            if is_out:
                v = outputs.get(n.lower(), v)
                kind, scale = out_kind(info)
                out += struct.pack("<BH", 0xAC, ordinal) + bvarchar(n) + struct.pack("<BIH", 1, 0, 0x0001)
                out += type_info(kind, scale) + encode(kind, scale, v)
        return bytes(out) + token_done(0xFE, 0, 0, 0)


class Handler(socketserver.BaseRequestHandler):
    def recv_exact(self, n):
        data = b""
        while len(data) < n:
            chunk = self.request.recv(n - len(data))
            if not chunk:
                raise EOFError
            data += chunk
        return data

    def read_message(self):
        data, kind = b"", None
        while True:
            head = self.recv_exact(8)
            kind, status, length = head[0], head[1], struct.unpack(">H", head[2:4])[0]
            data += self.recv_exact(length - 8)
            if status & 1:
                return kind, data

    def send(self, payload, kind=0x04):
        size = self.packet_size - 8
        chunks = [payload[i:i + size] for i in range(0, len(payload), size)] or [b""]
        for i, chunk in enumerate(chunks):
            last = i == len(chunks) - 1
            self.request.sendall(struct.pack(">BBHHBB", kind, 1 if last else 0, len(chunk) + 8, 51, (i + 1) % 256, 0) + chunk)

    def handle(self):
        self.packet_size = 4096
        session = None
        try:
            while True:
                kind, data = self.read_message()
                if kind == 0x12:  # PRELOGIN: version, encryption not supported, no instance, no MARS
                    opts = [(0, b"\x0b\x00\x0c\x38\x00\x00"), (1, b"\x02"), (2, b"\x00"), (4, b"\x00")]
                    head_len = 5 * len(opts) + 1
                    head, body = b"", b""
                    for token, value in opts:
                        head += struct.pack(">BHH", token, head_len + len(body), len(value))
                        body += value
                    self.send(head + b"\xff" + body)
                elif kind == 0x10:  # LOGIN7
                    version = struct.unpack_from("<I", data, 4)[0]
                    self.packet_size = max(512, min(32767, struct.unpack_from("<I", data, 8)[0] or 4096))
                    ib, cch = struct.unpack_from("<HH", data, 68)
                    dbname = data[ib:ib + 2 * cch].decode("utf-16-le") or "master"
                    session = Session()
                    try:
                        if dbname.lower() != "master":
                            session.use(dbname)
                    except Exception as e:
                        self.send(token_error(4060, "Cannot open database \"%s\": %s" % (dbname, e)) + token_done(0xFD, 0x02, 0, 0))
                        return
                    ack = b"\x01" + struct.pack(">I", version) + bvarchar("Microsoft SQL Server") + b"\x0b\x00\x0c\x38"
                    out = token_envchange(1, bvarchar(dbname), bvarchar("master"))
                    out += token_envchange(7, bytes([5]) + COLLATION, b"\x00")
                    out += token_envchange(4, bvarchar(str(self.packet_size)), bvarchar("4096"))
                    out += struct.pack("<BH", 0xAD, len(ack)) + ack + token_done(0xFD, 0, 0, 0)
                    self.send(out)
                elif kind == 0x01:  # SQL batch
                    text = data[struct.unpack_from("<I", data, 0)[0]:].decode("utf-16-le")
                    self.send(session.batch(text))
                elif kind == 0x03:  # RPC
                    self.send(self.rpc(session, data))
                elif kind == 0x0E:  # transaction manager: begin / commit / rollback
                    request = struct.unpack_from("<H", data, struct.unpack_from("<I", data, 0)[0])[0]
                    descriptor = b"\x08" + struct.pack("<Q", id(session))
                    if request == 5:
                        session.conn.execute("BEGIN")
                        out = token_envchange(8, descriptor, b"\x00")
                    else:
                        if session.conn.in_transaction:
                            session.conn.execute("COMMIT" if request == 7 else "ROLLBACK")
                        out = token_envchange(9 if request == 7 else 10, b"\x00", descriptor)
                    self.send(out + token_done(0xFD, 0, 0, 0))
                elif kind == 0x06:  # attention
                    self.send(token_done(0xFD, 0x20, 0, 0))
        except (EOFError, ConnectionError):
            pass
        finally:
            if session:
                session.conn.close()

    def rpc(self, session, data):
        p = struct.unpack_from("<I", data, 0)[0]
        n = struct.unpack_from("<H", data, p)[0]
        p += 2
        if n == 0xFFFF:
            procid = struct.unpack_from("<H", data, p)[0]
            name = {10: "sp_executesql"}.get(procid, "procid %d" % procid)
            p += 2
        else:
            name = data[p:p + 2 * n].decode("utf-16-le")
            p += 2 * n
        p += 2  # option flags
        params = []
        while p < len(data) and data[p] not in (0x80, 0xFF):
            ln = data[p]
            pname = data[p + 1:p + 1 + 2 * ln].decode("utf-16-le")
            p += 1 + 2 * ln
            status = data[p]
            info, p = read_typeinfo(data, p + 1)
            value, p = read_value(data, p, info)
            params.append((pname if pname.startswith("@") or not pname else "@" + pname, value, bool(status & 1), info))
        return session.rpc(name, params)


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


if __name__ == "__main__":
    if sys.argv[1] == "--exec":  # tdsserver.py --exec DATADIR DB SQL: runs SQL text there (seeding)
        DATADIR = os.path.abspath(sys.argv[2])
        os.makedirs(DATADIR, exist_ok=True)
        session = Session()
        session.use(sys.argv[3])
        session.run(sys.argv[4], {}, False, {}, bytearray())
        sys.exit(0)
    DATADIR = os.path.abspath(sys.argv[2])
    os.makedirs(DATADIR, exist_ok=True)
    with Server(("127.0.0.1", int(sys.argv[1])), Handler) as server:
        server.serve_forever()
