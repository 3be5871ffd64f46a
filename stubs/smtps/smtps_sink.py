# Stand-in mail server for the implicit-TLS (SMTPS) path: Debian's aiosmtpd behind TLS from the
# first byte, signing in only the given user and password, keeping each mail it gets in a Maildir.
# usage: smtps_sink.py PORT CERTFILE KEYFILE MAILDIR USER PASSWORD
import asyncio, ssl, sys, warnings
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import SMTP, AuthResult

warnings.filterwarnings("ignore")  # AUTH without STARTTLS: the whole connection is TLS here
port, cert, key, maildir, user, password = sys.argv[1:7]
context = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
context.load_cert_chain(cert, key)

def authenticator(server, session, envelope, mechanism, auth_data):
    ok = auth_data.login.decode() == user and auth_data.password.decode() == password
    return AuthResult(success=ok, handled=False)  # a refused login is answered 535

loop = asyncio.new_event_loop()
factory = lambda: SMTP(Mailbox(maildir), authenticator=authenticator, auth_require_tls=False, auth_required=True)
loop.run_until_complete(loop.create_server(factory, "127.0.0.1", int(port), ssl=context))
loop.run_forever()
