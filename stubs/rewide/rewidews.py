#!/usr/bin/python3
"""Stand-in for the ReWiDe web service (<Url>/ReWiDeWs.asmx): a plain SOAP 1.1 server on 127.0.0.1
(namespace https://rewide.it/, ReWiDeWsAuthentication UserName/Password header) answering the
operations 012's GoPlusServiceReWiDe calls. DataTables travel as .NET writes them (schema + diffgram).

Usage: /usr/bin/python3 rewidews.py PORT DATADIR [USER PASSWORD]

- ReWiDe* operations (ReWiDeInsCausaliMaga, ReWiDeInsSoggetti, ReWiDeInsTrasportatori,
  ReWiDeInsProdotti[V1], ReWiDeInsDoc, ReWiDeDelDoc, ReWiDeInsMvv, ReWiDeDelMvv, ReWiDeTraMvv) keep
  the rows pushed in DATADIR/pushed/<Operation>.json (appended, one list of row objects) and answer
  false; true (authentication failed) when the header or CodUtente/PswUtente are empty, or differ
  from the USER PASSWORD account where one is given.
- Plus* operations (PlusInsProdotti[V1|V2], PlusInsDoc, PlusDelDoc, PlusUpdMvv, PlusParamRwd,
  PlusGiacenze) hand out the rows a run places in DATADIR/pull/<Operation>.json (a list of row
  objects), as a table with the columns the client reads (COLUMNS). What is handed out is
  dropped, except PlusGiacenze (state, not a queue).
"""
import json
import os
import sys
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

NS = "https://rewide.it/"
DATADIR = None
ACCOUNT = None
LOCK = threading.Lock()
KEEP = ("PlusGiacenze",)
# The columns of each table handed out (s string, i int, d decimal, b boolean), as the client reads them.
COLUMNS = {
    "PlusInsProdottiV2": "ProdottoId:i CodProdotto DesProdotto1 DesProdotto2 UmMaga CodCategoria CodClassificazione CodStatoFisico "
                         "CodCapacita CodColore CodAnnata:i CodZonaViticola CodDopIgp AttoCert NumCertDOP DataCertDOP:i Lotti:b "
                         "CodPraticaEno CodProdottoGes TitoloAlcolEff:d",
    "PlusInsDoc": "DocStart:b DocEnd:b CodICQRF DocId:i Anno:i CodOperazione CodCauPlus NumDoc:i DataDoc:i NumGiustificativo "
                  "DataGiustificativo:i CodCliente CodFornitore CodCommittente RigaId:i Sezione:i Riga:i CodProdotto UmMaga QtMaga:d "
                  "UmPerdita QtPerdita:d Lotto",
    "PlusDelDoc": "DocId:i",
    "PlusUpdMvv": "DocPlusId:i NumMvv MarcaTemp",
    "PlusParamRwd": "SianProdData:i SianTestData:i",
    "PlusGiacenze": "CodICQRF CodProdotto UmMaga QtMagaEsi:d",
}
XS = {"s": "xs:string", "i": "xs:int", "d": "xs:decimal", "b": "xs:boolean"}


def local(tag):
    return tag.split("}")[-1]


def rows_of(table_el):
    """The rows of a DataTable element (schema + diffgram) as a list of {column: text}."""
    rows = []
    for el in table_el.iter():
        if local(el.tag) == "diffgram":
            for doc in el:
                if local(doc.tag) == "before" or local(doc.tag) == "errors":
                    continue
                for row in doc:
                    rows.append({local(c.tag): (c.text or "") for c in row})
    return rows


def text_of(v):
    if isinstance(v, bool):
        return "true" if v else "false"
    return escape(str(v))


def datatable(op, rows):
    """The DataTable of operation op as .NET serializes it: its schema, then the diffgram of its rows."""
    name = op[4:]
    cols = {c.split(":")[0]: XS[(c + ":s").split(":")[1]] for c in COLUMNS.get(op, "Id:i").split()}
    schema = ('<xs:schema id="NewDataSet" xmlns="" xmlns:xs="http://www.w3.org/2001/XMLSchema" '
              'xmlns:msdata="urn:schemas-microsoft-com:xml-msdata">'
              '<xs:element name="NewDataSet" msdata:IsDataSet="true" msdata:MainDataTable="%s" msdata:UseCurrentLocale="true">'
              '<xs:complexType><xs:choice minOccurs="0" maxOccurs="unbounded"><xs:element name="%s"><xs:complexType><xs:sequence>'
              % (name, name))
    schema += "".join('<xs:element name="%s" type="%s" minOccurs="0" />' % (c, t) for c, t in cols.items())
    schema += "</xs:sequence></xs:complexType></xs:element></xs:choice></xs:complexType></xs:element></xs:schema>"
    body = "".join('<%s diffgr:id="%s%d" msdata:rowOrder="%d">%s</%s>' % (
        name, name, i + 1, i, "".join("<%s>%s</%s>" % (k, text_of(r[k]), k) for k in cols if k in r), name)
        for i, r in enumerate(rows))
    return schema + ('<diffgr:diffgram xmlns:msdata="urn:schemas-microsoft-com:xml-msdata" '
                     'xmlns:diffgr="urn:schemas-microsoft-com:xml-diffgram-v1"><DocumentElement xmlns="">%s'
                     '</DocumentElement></diffgr:diffgram>' % body)


def envelope(inner):
    return ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/" '
            'xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema">'
            '<soap:Body>%s</soap:Body></soap:Envelope>' % inner)


def handle(op, args, auth):
    authorised = auth.get("UserName") and auth.get("Password") and args.get("CodUtente") and args.get("PswUtente") and \
        ACCOUNT in (None, (args.get("CodUtente"), args.get("PswUtente")))
    if op.startswith("ReWiDe"):
        if not authorised:
            return "true"
        table = next((v for k, v in args.items() if isinstance(v, list)), [])
        path = os.path.join(DATADIR, "pushed", op + ".json")
        with LOCK:
            kept = json.load(open(path)) if os.path.exists(path) else []
            kept.extend(table)
            os.makedirs(os.path.dirname(path), exist_ok=True)
            with open(path, "w") as f:
                json.dump(kept, f, indent=1)
        return "false"
    if op.startswith("Plus"):
        rows = []
        path = os.path.join(DATADIR, "pull", op + ".json")
        with LOCK:
            if authorised and os.path.exists(path):
                rows = json.load(open(path))
                if op not in KEEP:
                    os.remove(path)
        return datatable(op, rows)
    raise KeyError(op)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        data = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        root = ET.fromstring(data)
        auth, call = {}, None
        for part in root:
            if local(part.tag) == "Header":
                for h in part:
                    auth = {local(c.tag): (c.text or "") for c in h}
            if local(part.tag) == "Body":
                call = part[0]
        op = local(call.tag)
        args = {}
        for a in call:
            args[local(a.tag)] = rows_of(a) if len(a) else (a.text or "")
        try:
            result = handle(op, args, auth)
            out = envelope('<%sResponse xmlns="%s"><%sResult>%s</%sResult></%sResponse>' % (op, NS, op, result, op, op))
            code = 200
        except Exception as e:
            out = envelope('<soap:Fault><faultcode>soap:Server</faultcode><faultstring>%s</faultstring></soap:Fault>' % escape(repr(e)))
            code = 500
        body = out.encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def log_message(self, *a):
        pass


if __name__ == "__main__":
    DATADIR = sys.argv[2]
    ACCOUNT = tuple(sys.argv[3:5]) or None
    os.makedirs(DATADIR, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
