# Stand-in for the mail servers: Debian's aiosmtpd on 587, 2525 and 25 (STARTTLS required before any mail,
# any login accepted, the mail provider's sign-in not being rebuilt), each saving what it gets into base/port.
import ssl, sys, time
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult

base, cert, key = sys.argv[1:4]
tls = ssl.SSLContext(ssl.PROTOCOL_TLS_SERVER)
tls.minimum_version = ssl.TLSVersion.TLSv1  # Mono's SmtpClient speaks TLS 1.0 only
tls.set_ciphers("DEFAULT:@SECLEVEL=0")
tls.load_cert_chain(cert, key)
for port in (587, 2525, 25):
    Controller(Mailbox(f"{base}/{port}"), hostname="127.0.0.1", port=port, tls_context=tls, require_starttls=True,
               authenticator=lambda *args: AuthResult(success=True)).start()
while True:
    time.sleep(3600)
