#!/usr/bin/env python3
"""Plain stand-in for GoPlusRemoteService, the TCP print server of the ERP (port 1400).

Not the real service: it reads one command per connection, answers OK to a well-formed
  WINCEPRINTDOC;Azienda;Utente;AppId;TpDoc;DocId
  WINCEPRINTETI;Azienda;Utente;AppId;CaId;NumCopie
and an error text to anything else, and appends each request with its answer to a log
file (one line each) so that a run can see what arrived. Nothing is printed.

usage: printserver.py PORT LOGFILE
"""
import socketserver
import sys

FIELDS = {"WINCEPRINTDOC": (3, 5), "WINCEPRINTETI": (3, 4, 5)}  # indexes of the numeric fields


def answer(command):
    parts = command.split(";")
    numeric = FIELDS.get(parts[0].upper())
    if numeric is None:
        return "ERRORE: comando sconosciuto"
    if len(parts) != 6 or not all(p.strip() for p in parts):
        return "ERRORE: numero di campi errato"
    if not all(parts[i].strip().isdigit() for i in numeric):
        return "ERRORE: campo numerico non valido"
    return "OK"


class Handler(socketserver.BaseRequestHandler):
    def handle(self):
        command = self.request.recv(4096).decode("ascii", "replace").strip()
        if not command:  # a connection that only looks whether the port is open
            return
        reply = answer(command)
        with open(self.server.log, "a", encoding="utf-8") as log:
            log.write(f"{command}\t{reply}\n")
        self.request.sendall(reply.encode("ascii"))


if __name__ == "__main__":
    socketserver.ThreadingTCPServer.allow_reuse_address = True
    server = socketserver.ThreadingTCPServer(("127.0.0.1", int(sys.argv[1])), Handler)
    server.log = sys.argv[2]
    server.serve_forever()
