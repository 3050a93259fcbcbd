# Loopback SMTP peer of the TelveRen tests: Debian's aiosmtpd (run with /usr/bin/python3).
# Arguments: port user password [certfile keyfile]. AUTH LOGIN accepts only user/password; with a certificate
# it offers STARTTLS (SECLEVEL=0, so that Mono's TLS meets it). Each mail is printed to stdout. A mail whose subject
# starts with "Slow" is taken 2 s late; the password "stall" gets its answer 5 s late.
import asyncio
import ssl
import sys
import time
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

port, usr, pwd, cert, key = (sys.argv[1:] + [""] * 5)[:5]


class Handler:
    async def handle_DATA(self, server, session, envelope):
        if b"Subject: Slow" in envelope.content:
            await asyncio.sleep(2)
        print("MAIL FROM:%s TO:%s TLS:%s\n%s\n.END" % (envelope.mail_from, ",".join(envelope.rcpt_tos),
              session.ssl is not None, envelope.content.decode("utf-8", "replace")), flush=True)
        return "250 OK"


def auth(server, session, envelope, mechanism, data):
    if data.password == b"stall":
        time.sleep(5)
    return AuthResult(success=data.login.decode() == usr and data.password.decode() == pwd, handled=False)


ctx = None
if cert:
    ctx = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
    ctx.set_ciphers("DEFAULT:@SECLEVEL=0")
    ctx.load_cert_chain(cert, key)
Controller(Handler(), hostname="127.0.0.1", port=int(port), authenticator=auth, auth_require_tls=False,
           tls_context=ctx, require_starttls=False).start()
print("READY", flush=True)
while True:
    time.sleep(60)
