#!/usr/bin/python3
# A stand-in for the developer's mail server, for runs and tests on this machine only: SMTP on
# localhost with STARTTLS (a self-signed certificate for localhost, made at each start) and AUTH
# for the one account given on the command line; every mail it receives goes into a Maildir.
#
#   smtp_stub.py PORT FOLDER USER PASSWORD
#
# FOLDER gets cert.pem (for cert-sync), key.pem and the Maildir; "ready" is printed once it listens.
import os, signal, ssl, subprocess, sys
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

port, folder, user, password = sys.argv[1:5]
cert, key = os.path.join(folder, "cert.pem"), os.path.join(folder, "key.pem")
subprocess.run(["openssl", "req", "-x509", "-newkey", "rsa:2048", "-nodes", "-days", "2",
                "-keyout", key, "-out", cert, "-subj", "/CN=localhost",
                "-addext", "subjectAltName=DNS:localhost"], check=True, capture_output=True)
context = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
context.load_cert_chain(cert, key)
context.set_ciphers("DEFAULT:@SECLEVEL=0")  # Mono's TLS client needs this against OpenSSL 3


def authenticator(server, session, envelope, mechanism, auth_data):
    return AuthResult(success=auth_data.login.decode() == user and auth_data.password.decode() == password)


controller = Controller(Mailbox(os.path.join(folder, "Maildir")), hostname="localhost", port=int(port),
                        tls_context=context, require_starttls=True,
                        authenticator=authenticator, auth_required=True)
controller.start()
print("ready", flush=True)
signal.sigwait({signal.SIGTERM, signal.SIGINT})
controller.stop()
