#!/usr/bin/env python3
"""Plain stand-in for a machine's OPC UA server (a device), for 010 CaldaNex.

Not OPC UA: it speaks the line protocol of the Opc.Ua stand-in beside it (OpcUa.vb).
It holds node values, pushes each change to the connections subscribed to that node,
takes writes, and lets a run change or read a value.

  python3 machine.py PORT [NODE=VALUE ...] [--user NAME:PASSWORD]   serve on 127.0.0.1:PORT (the last = parts node and value)
  python3 machine.py set PORT NODE VALUE                            change a value (as the machine would)
  python3 machine.py get PORT NODE                                  print a value

Lines end with LF; fields are tab-separated and percent-encoded. Requests and answers:
  HELLO [USER PASSWORD]   -> STATUS code (0, or BadUserAccessDenied when --user is set and differs)
  SUBSCRIBE NODE          -> STATUS code, then NOTIFY NODE VALUE TIME now and after every change
  WRITE NODE VALUE        -> STATUS code (BadNodeIdUnknown for a node the machine lacks)
  SET NODE VALUE          -> STATUS 0 (creates the node)
  GET NODE                -> STATUS code VALUE
"""
import socket
import socketserver
import sys
import threading
from datetime import datetime, timezone
from urllib.parse import quote, unquote

GOOD, BAD_USER, BAD_NODE = 0, 0x801F0000, 0x80340000

values = {}
subscribers = {}          # node -> set of handlers
lock = threading.Lock()
required_user = None


def line(*fields):
    return ("\t".join(quote(str(f), safe="") for f in fields) + "\n").encode()


class Connection(socketserver.StreamRequestHandler):
    def send(self, *fields):
        with self.send_lock:
            self.wfile.write(line(*fields))

    def change(self, node, value):
        stamp = datetime.now(timezone.utc).strftime("%Y-%m-%dT%H:%M:%SZ")
        with lock:
            values[node] = value
            targets = list(subscribers.get(node, ()))
        for target in targets:
            try:
                target.send("NOTIFY", node, value, stamp)
            except OSError:
                pass

    def handle(self):
        self.send_lock = threading.Lock()
        try:
            for raw in self.rfile:
                fields = [unquote(f) for f in raw.decode().rstrip("\n").split("\t")]
                command, args = fields[0], fields[1:]
                if command == "HELLO":
                    given = ":".join(args) if args else None
                    self.send("STATUS", BAD_USER if required_user and given != required_user else GOOD)
                elif command == "SUBSCRIBE":
                    node = args[0]
                    with lock:
                        known = node in values
                        if known:
                            subscribers.setdefault(node, set()).add(self)
                        value = values.get(node)
                    self.send("STATUS", GOOD if known else BAD_NODE)
                    if known:
                        self.send("NOTIFY", node, value, datetime.now(timezone.utc).strftime("%Y-%m-%dT%H:%M:%SZ"))
                elif command == "WRITE":
                    if args[0] not in values:
                        self.send("STATUS", BAD_NODE)
                    else:
                        self.send("STATUS", GOOD)
                        self.change(args[0], args[1])
                elif command == "SET":
                    self.send("STATUS", GOOD)
                    self.change(args[0], args[1])
                elif command == "GET":
                    with lock:
                        known, value = args[0] in values, values.get(args[0], "")
                    self.send("STATUS", GOOD if known else BAD_NODE, value)
        finally:
            with lock:
                for targets in subscribers.values():
                    targets.discard(self)


class Server(socketserver.ThreadingTCPServer):
    daemon_threads = True
    allow_reuse_address = True


def client(port, *fields):
    with socket.create_connection(("127.0.0.1", int(port))) as sock:
        sock.sendall(line(*fields))
        answer = sock.makefile().readline().rstrip("\n").split("\t")
    return [unquote(f) for f in answer]


def main(argv):
    global required_user
    if argv and argv[0] == "set":
        client(argv[1], "SET", argv[2], argv[3])
        return
    if argv and argv[0] == "get":
        answer = client(argv[1], "GET", argv[2])
        print(answer[2] if answer[1] == "0" else "unknown node")
        return
    port = int(argv[0])
    for arg in argv[1:]:
        if arg.startswith("--user"):
            required_user = arg.split("=", 1)[1] if "=" in arg else None
        else:
            node, value = arg.rsplit("=", 1) if "=" in arg else (arg, "")
            values[node] = value
    Server(("127.0.0.1", port), Connection).serve_forever()


if __name__ == "__main__":
    args = sys.argv[1:]
    if "--user" in args:          # "--user NAME:PASSWORD" as two words
        i = args.index("--user")
        args[i:i + 2] = ["--user=" + args[i + 1]]
    main(args)
