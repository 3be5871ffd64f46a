#!/usr/bin/python3
"""Stand-in for the customs (Dogane) telematic web services reached by 012's GoPlusDogane: a plain
SOAP 1.1 server on 127.0.0.1 (namespace urn:goplusdogane) with the three operations the library
calls, each for the environment the request names (Ambiente P test, R real), kept apart.

Usage: /usr/bin/python3 doganews.py PORT DATADIR

- Users: DATADIR/utenti.json, {"user": "password", ...}; a request with other credentials gets the
  fault "Autenticazione fallita: utente o password errati".
- Invia (CodFlusso, File base64): keeps the file as DATADIR/<Ambiente>/ricevuti/<Ticket>_<CodFlusso>.xml
  and answers its Ticket. Its outcome is decided at once: OK when the file is well-formed XML,
  else KO with the parser's message.
- Esito (Ticket): Stato OK/KO and Descrizione of a file sent; a ticket never given is a fault.
- ScaricaEmcs: hands out the EMCS files a run places in DATADIR/<Ambiente>/emcs/*.xml (File elements
  with Nome, base64), each once (then moved to emcs/consegnati/).
"""
import base64
import json
import os
import shutil
import sys
import threading
import xml.etree.ElementTree as ET
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from xml.sax.saxutils import escape, quoteattr

NS = "urn:goplusdogane"
DATADIR = None
LOCK = threading.Lock()


def local(tag):
    return tag.split("}")[-1]


def load():
    path = os.path.join(DATADIR, "state.json")
    return json.load(open(path)) if os.path.exists(path) else {"next": 1, "tickets": {}}


def save(state):
    with open(os.path.join(DATADIR, "state.json"), "w") as f:
        json.dump(state, f, indent=1)


def handle(op, a):
    users_path = os.path.join(DATADIR, "utenti.json")
    users = json.load(open(users_path)) if os.path.exists(users_path) else {}
    if not a.get("Utente") or users.get(a.get("Utente")) != a.get("Password"):
        raise ValueError("Autenticazione fallita: utente o password errati")
    amb = a.get("Ambiente")
    if amb not in ("P", "R"):
        raise ValueError("Ambiente non valido: %s" % amb)
    with LOCK:
        state = load()
        if op == "Invia":
            data = base64.b64decode(a.get("File", ""))
            ticket = "%s%06d" % (amb, state["next"])
            state["next"] += 1
            folder = os.path.join(DATADIR, amb, "ricevuti")
            os.makedirs(folder, exist_ok=True)
            with open(os.path.join(folder, "%s_%s.xml" % (ticket, a.get("CodFlusso", ""))), "wb") as f:
                f.write(data)
            try:
                ET.fromstring(data)
                esito = ("OK", "Flusso %s acquisito" % a.get("CodFlusso", ""))
            except ET.ParseError as e:
                esito = ("KO", "Flusso %s scartato: %s" % (a.get("CodFlusso", ""), e))
            state["tickets"][ticket] = {"Ambiente": amb, "Stato": esito[0], "Descrizione": esito[1]}
            save(state)
            return "<Ticket>%s</Ticket>" % ticket
        if op == "Esito":
            t = state["tickets"].get(a.get("Ticket", ""))
            if t is None or t["Ambiente"] != amb:
                raise ValueError("Ticket sconosciuto: %s" % a.get("Ticket", ""))
            return "<Stato>%s</Stato><Descrizione>%s</Descrizione>" % (t["Stato"], escape(t["Descrizione"]))
        if op == "ScaricaEmcs":
            folder = os.path.join(DATADIR, amb, "emcs")
            out = ""
            if os.path.isdir(folder):
                done = os.path.join(folder, "consegnati")
                os.makedirs(done, exist_ok=True)
                for name in sorted(n for n in os.listdir(folder) if n.lower().endswith(".xml")):
                    with open(os.path.join(folder, name), "rb") as f:
                        out += "<File Nome=%s>%s</File>" % (quoteattr(name), base64.b64encode(f.read()).decode())
                    shutil.move(os.path.join(folder, name), os.path.join(done, name))
            return out
    raise KeyError(op)


class Handler(BaseHTTPRequestHandler):
    def do_POST(self):
        root = ET.fromstring(self.rfile.read(int(self.headers.get("Content-Length", 0))))
        call = next(part for part in root if local(part.tag) == "Body")[0]
        op = local(call.tag)
        try:
            inner = '<%sResponse xmlns="%s">%s</%sResponse>' % (op, NS, handle(op, {local(c.tag): (c.text or "") for c in call}), op)
            code = 200
        except Exception as e:
            inner = "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>%s</faultstring></soap:Fault>" % escape(str(e))
            code = 500
        body = ('<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">'
                "<soap:Body>%s</soap:Body></soap:Envelope>" % inner).encode("utf-8")
        self.send_response(code)
        self.send_header("Content-Type", "text/xml; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)

    def log_message(self, *a):
        pass


if __name__ == "__main__":
    DATADIR = sys.argv[2]
    os.makedirs(DATADIR, exist_ok=True)
    ThreadingHTTPServer(("127.0.0.1", int(sys.argv[1])), Handler).serve_forever()
