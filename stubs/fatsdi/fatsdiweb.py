#!/usr/bin/python3
"""Stand-in for the SdI e-invoicing exchange web service (<UrlSync>/FatSdiWeb.asmx): a plain SOAP 1.1
server on 127.0.0.1 (namespace http://www.fatturapa.it, FatSdiWebAuthentication user/password header)
answering the 12 operations the 011 client calls.

Usage: /usr/bin/python3 fatsdiweb.py PORT DATADIR

- PutFattureTxV10 keeps each invoice sent (DATADIR/tx/) and, for each, prepares its outcome
  (GetEsitiTxV10) and one message (GetMessaggiTxV10): a delivery receipt RC when the file is an XML
  invoice, a signed .p7m or a zip, else a rejection NS.
- GetFattureRxV10 hands out the invoices a run places in DATADIR/rx/ (*.xml) whose buyer
  (CessionarioCommittente) has the VAT number or tax code asked for, with a metadata file.
- PutRisposteRxV10 keeps the company's answers and prepares their outcome (GetEsitiRxV10, ES01).
- GetNotificheDecTerRxV10 hands out a deadline notice (DT) for each invoice taken without an answer.
- The Commit* operations drop what they name; what is committed is not handed out again.
State: DATADIR/state.json.
"""
import base64
import datetime
import json
import os
import sys
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape

NS = "http://www.fatturapa.it"
SOAP = "http://schemas.xmlsoap.org/soap/envelope/"
DATADIR = None
LOCK = threading.Lock()


def load():
    path = os.path.join(DATADIR, "state.json")
    if os.path.exists(path):
        with open(path) as f:
            return json.load(f)
    return {"next": 1, "tx": [], "esitiTx": [], "msgTx": [], "rx": {}, "esitiRx": [], "ndt": []}


def save(state):
    with open(os.path.join(DATADIR, "state.json"), "w") as f:
        json.dump(state, f, indent=1)


def now():
    n = datetime.datetime.now()
    return n, int(n.strftime("%Y%m%d")), int(n.strftime("%H%M%S"))


def local(tag):
    return tag.split("}")[-1]


def child(el, name):
    for c in el:
        if local(c.tag) == name:
            return c
    return None


def text(el, name, default=""):
    c = child(el, name)
    return default if c is None or c.text is None else c.text


def items(el, name):
    c = child(el, name)
    return [] if c is None else [{local(f.tag): (f.text or "") for f in i} for i in c]


def xml_value(v):
    if isinstance(v, bytes):
        return base64.b64encode(v).decode()
    return escape(str(v))


def xml_obj(fields):
    out = []
    for k, v in fields:
        if v is None:
            continue
        if isinstance(v, tuple):  # (item type name, [fields lists])
            out.append("<%s>%s</%s>" % (k, "".join("<%s>%s</%s>" % (v[0], xml_obj(i), v[0]) for i in v[1]), k))
        else:
            out.append("<%s>%s</%s>" % (k, xml_value(v), k))
    return "".join(out)


def first_text(root, path):
    for el in root.iter():
        if local(el.tag) == path[-1]:
            return (el.text or "").strip()
    return ""


def buyer_ids(root):
    ids = set()
    for el in root.iter():
        if local(el.tag) == "CessionarioCommittente":
            for sub in el.iter():
                if local(sub.tag) in ("IdCodice", "CodiceFiscale") and sub.text:
                    ids.add(sub.text.strip().upper())
    return ids


def receipt(kind, sdi, nome, when):
    iso = when.strftime("%Y-%m-%dT%H:%M:%S")
    if kind == "RC":
        body = ("<IdentificativoSdI>%s</IdentificativoSdI><NomeFile>%s</NomeFile><DataOraRicezione>%s</DataOraRicezione>"
                "<DataOraConsegna>%s</DataOraConsegna><Destinatario><Codice>0000000</Codice>"
                "<Descrizione>Destinatario della fattura</Descrizione></Destinatario>") % (sdi, escape(nome), iso, iso)
        return ("<RicevutaConsegna>%s</RicevutaConsegna>" % body).encode()
    body = ("<IdentificativoSdI>%s</IdentificativoSdI><NomeFile>%s</NomeFile><DataOraRicezione>%s</DataOraRicezione>"
            "<ListaErrori><Errore><Codice>00102</Codice><Descrizione>File non integro (firma non valida)</Descrizione>"
            "</Errore></ListaErrori>") % (sdi, escape(nome), iso)
    return ("<NotificaScarto>%s</NotificaScarto>" % body).encode()


def readable(data, name):
    low = name.lower()
    if low.endswith(".p7m") or low.endswith(".zip"):
        return len(data) > 0
    try:
        ET.fromstring(data)
        return True
    except ET.ParseError:
        return False


def op_PutFattureTxV10(state, req, cod, piva):
    out = []
    when, d, t = now()
    os.makedirs(os.path.join(DATADIR, "tx"), exist_ok=True)
    for f in items(req, "FattureTx"):
        fid = state["next"]
        state["next"] += 1
        data = base64.b64decode(f.get("StreamFile", ""))
        nome = f.get("NomeFile", "")
        with open(os.path.join(DATADIR, "tx", "%d_%s" % (fid, os.path.basename(nome))), "wb") as fh:
            fh.write(data)
        sdi = str(fid).zfill(9)
        state["tx"].append({"FatturaId": fid, "PartitaIva": piva, "NomeFile": nome, "FatturaIdCli": f.get("FatturaIdCli")})
        state["esitiTx"].append({"FatturaId": fid, "PartitaIva": piva, "IdentificativoSdI": sdi, "DRicezione": d, "TRicezione": t, "Errore": ""})
        kind = "RC" if readable(data, nome) else "NS"
        stem = nome.split(".")[0]
        msgname = "%s_%s_001.xml" % (stem, kind)
        state["msgTx"].append({"FatturaId": fid, "PartitaIva": piva, "TpMsg": kind, "IdentificativoSdI": sdi,
                               "NomeFile": msgname, "StreamFile": base64.b64encode(receipt(kind, sdi, nome, when)).decode(),
                               "DMsg": d, "TMsg": t})
        out.append([("FatturaId", fid), ("NomeFile", nome)])
    return [("MsgErrore", ""), ("FattureTx", ("FatturaTxOutItemV10_Type", out))]


def op_GetEsitiTxV10(state, req, cod, piva):
    rows = [[(k, e[k]) for k in ("FatturaId", "IdentificativoSdI", "DRicezione", "TRicezione", "Errore")]
            for e in state["esitiTx"] if e["PartitaIva"] == piva]
    return [("MsgErrore", ""), ("EsitiTx", ("EsitoTxV10_Type", rows))]


def drop(state, key, req, listname, match=("FatturaId",)):
    done = [tuple(i.get(m) for m in match) for i in items(req, listname)]
    state[key] = [e for e in state[key] if tuple(str(e[m]) for m in match) not in done]
    return [("MsgErrore", "")]


def op_CommitEsitiTxV10(state, req, cod, piva):
    return drop(state, "esitiTx", req, "CommitEsitiTx")


def op_GetMessaggiTxV10(state, req, cod, piva):
    rows = [[("FatturaId", m["FatturaId"]), ("TpMsg", m["TpMsg"]), ("IdentificativoSdI", m["IdentificativoSdI"]),
             ("NomeFile", m["NomeFile"]), ("StreamFile", base64.b64decode(m["StreamFile"])), ("DMsg", m["DMsg"]), ("TMsg", m["TMsg"])]
            for m in state["msgTx"] if m["PartitaIva"] == piva]
    return [("MsgErrore", ""), ("MessaggiTx", ("MessaggioTxV10_Type", rows))]


def op_CommitMessaggiTxV10(state, req, cod, piva):
    return drop(state, "msgTx", req, "CommitMessaggiTx", ("FatturaId", "TpMsg"))


def op_GetFattureRxV10(state, req, cod, piva):
    folder = os.path.join(DATADIR, "rx")
    rows = []
    for name in sorted(os.listdir(folder)) if os.path.isdir(folder) else []:
        path = os.path.join(folder, name)
        if not name.lower().endswith(".xml") or not os.path.isfile(path):
            continue
        with open(path, "rb") as fh:
            data = fh.read()
        try:
            root = ET.fromstring(data)
        except ET.ParseError:
            continue
        if piva.upper() not in buyer_ids(root):
            continue
        rx = state["rx"].get(name)
        if rx is None:
            when, d, t = now()
            fid = state["next"]
            state["next"] += 1
            rx = state["rx"][name] = {"FatturaId": fid, "PartitaIva": piva, "DRicezione": d, "TRicezione": t,
                                      "Committed": False, "Risposta": "", "Ndt": False}
        if rx["Committed"]:
            continue
        data_fat = first_text(root, ["Data"]).replace("-", "")
        sdi = str(rx["FatturaId"]).zfill(9)
        stem = name[:-4]
        meta = ("<FileMetadati><IdentificativoSdI>%s</IdentificativoSdI><NomeFile>%s</NomeFile>"
                "<CodiceDestinatario>%s</CodiceDestinatario></FileMetadati>") % (sdi, escape(name), escape(first_text(root, ["CodiceDestinatario"])))
        rows.append([("FatturaId", rx["FatturaId"]), ("CodDestinatario", first_text(root, ["CodiceDestinatario"])),
                     ("IdentificativoSdI", sdi), ("DFat", int(data_fat) if data_fat.isdigit() else 0),
                     ("NomeFile", name), ("StreamFile", data), ("NomeFileXml", name), ("StreamFileXml", data),
                     ("NomeFileMetadati", stem + "_MT_001.xml"), ("StreamFileMetadati", meta.encode()),
                     ("DRicezione", rx["DRicezione"]), ("TRicezione", rx["TRicezione"]), ("Risposta", ""), ("Esito", ""),
                     ("DEsito", 0), ("TEsito", 0), ("Firmato", 0), ("Zippato", 0)])
    return [("MsgErrore", ""), ("FattureRx", ("FatturaRxV10_Type", rows))]


def rx_by_id(state, fid):
    for name, rx in state["rx"].items():
        if str(rx["FatturaId"]) == str(fid):
            return name, rx
    return None, None


def op_CommitFattureRxV10(state, req, cod, piva):
    for i in items(req, "CommitFattureRx"):
        name, rx = rx_by_id(state, i.get("FatturaId"))
        if rx is not None:
            rx["Committed"] = True
    return [("MsgErrore", "")]


def op_PutRisposteRxV10(state, req, cod, piva):
    when, d, t = now()
    for i in items(req, "RisposteRx"):
        name, rx = rx_by_id(state, i.get("FatturaIdSrv"))
        if rx is None:
            return [("MsgErrore", "Fattura %s non trovata" % i.get("FatturaIdSrv"))]
        rx["Risposta"] = i.get("Risposta", "")
        state["esitiRx"].append({"FatturaId": rx["FatturaId"], "PartitaIva": piva, "Esito": "ES01", "DEsito": d, "TEsito": t})
    return [("MsgErrore", "")]


def op_GetEsitiRxV10(state, req, cod, piva):
    rows = [[(k, e[k]) for k in ("FatturaId", "Esito", "DEsito", "TEsito")] for e in state["esitiRx"] if e["PartitaIva"] == piva]
    return [("MsgErrore", ""), ("EsitiRx", ("EsitoRxV10_Type", rows))]


def op_CommitEsitiRxV10(state, req, cod, piva):
    return drop(state, "esitiRx", req, "CommitEsitiRx")


def op_GetNotificheDecTerRxV10(state, req, cod, piva):
    when, d, t = now()
    rows = []
    for name, rx in state["rx"].items():
        if rx["PartitaIva"] == piva and rx["Committed"] and not rx["Risposta"] and not rx["Ndt"]:
            sdi = str(rx["FatturaId"]).zfill(9)
            body = ("<NotificaDecorrenzaTermini><IdentificativoSdI>%s</IdentificativoSdI><NomeFile>%s</NomeFile>"
                    "<Descrizione>Decorsi i termini per la risposta</Descrizione></NotificaDecorrenzaTermini>") % (sdi, escape(name))
            rows.append([("FatturaId", rx["FatturaId"]), ("IdentificativoSdI", sdi), ("NomeFile", name[:-4] + "_DT_001.xml"),
                         ("StreamFile", body.encode()), ("DRicezione", d), ("TRicezione", t)])
    return [("MsgErrore", ""), ("NotificheDecTerRx", ("NotificaDecTerRxV10_Type", rows))]


def op_CommitNotificheDecTerRxV10(state, req, cod, piva):
    for i in items(req, "CommitNotificheDecTerRx"):
        name, rx = rx_by_id(state, i.get("FatturaId"))
        if rx is not None:
            rx["Ndt"] = True
    return [("MsgErrore", "")]


class Handler(BaseHTTPRequestHandler):
    def log_message(self, *args):
        pass

    def do_POST(self):
        body = self.rfile.read(int(self.headers.get("Content-Length", 0)))
        env = ET.fromstring(body)
        header, soapbody = child(env, "Header"), child(env, "Body")
        req = soapbody[0]
        op = local(req.tag)
        auth = child(header, "FatSdiWebAuthentication") if header is not None else None
        with LOCK:
            if auth is None or not text(auth, "UserName"):
                result = [("MsgErrore", "Autenticazione mancante")]
            else:
                state = load()
                result = globals()["op_" + op](state, req, text(req, "CodTrasmittente"), text(req, "PartitaIva"))
                save(state)
        answer = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="%s"><soap:Body>'
                  '<%sResponse xmlns="%s"><%sResult>%s</%sResult></%sResponse></soap:Body></soap:Envelope>'
                  % (SOAP, op, NS, op, xml_obj(result), op, op)).encode("utf-8")
        self.send_response(200)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(answer)))
        self.end_headers()
        self.wfile.write(answer)


if __name__ == "__main__":
    DATADIR = sys.argv[2]
    os.makedirs(DATADIR, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
