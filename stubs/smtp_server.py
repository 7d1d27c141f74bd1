# Stand-in of the SMTP server for local runs and tests (launcher of Debian's python3-aiosmtpd).
# 127.0.0.1:587, STARTTLS required, AUTH (PLAIN/LOGIN) checked against one user and password,
# every message delivered into one Maildir (the mailbox that the POP3 server reads).
# Uso: python3 smtp_server.py certificato.pem chiave.pem utente password cartella_maildir
import ssl, sys, threading
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

certificato, chiave, utente, password, maildir = sys.argv[1:6]

def autentica(server, session, envelope, mechanism, auth_data):
    ok = auth_data.login.decode() == utente and auth_data.password.decode() == password
    return AuthResult(success=ok, handled=False)  # not handled: the server answers 535 itself

contesto = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
contesto.load_cert_chain(certificato, chiave)
contesto.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's TLS completes the handshake only at this level
server = Controller(Mailbox(maildir), hostname="127.0.0.1", port=587, tls_context=contesto,
                    require_starttls=True, authenticator=autentica, auth_require_tls=True)
server.start()
threading.Event().wait()
