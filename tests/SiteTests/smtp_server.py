"""
The local SMTP server of the mail test, from Debian's python3-aiosmtpd: on 127.0.0.1:PORT, with
STARTTLS over the given certificate, taking only the given login, and keeping each message in a
maildir. OpenSSL 3 refuses the TLS handshake of Mono's SmtpClient at its default security level,
so the level is lowered.
Usage: python3 smtp_server.py PORT CERT KEY MAILDIR USER PASSWORD
"""
import logging, ssl, sys, time
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

port, cert, key, maildir, user, password = sys.argv[1:]
logging.disable(logging.WARNING)
tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
tls.minimum_version = ssl.TLSVersion.MINIMUM_SUPPORTED
tls.set_ciphers("DEFAULT:@SECLEVEL=0")
tls.load_cert_chain(cert, key)


def login(server, session, envelope, mechanism, data):
    return AuthResult(success=(data.login.decode(), data.password.decode()) == (user, password))


Controller(Mailbox(maildir), hostname="127.0.0.1", port=int(port), tls_context=tls,
           require_starttls=True, authenticator=login).start()
while True:
    time.sleep(60)
