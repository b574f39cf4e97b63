# Stand-in SMTP server for the mails the program sends (ZalsaLioIntegration SmtpMailSender for TorraNor's supplier
# invoices, ZalsaLio's GPS server): a start wrapper around Debian's python3-aiosmtpd. It keeps every
# delivered mail as DATA/delivered/<n>.eml and records each session's envelope in DATA/smtp.log.
# AUTH (LOGIN/PLAIN, without TLS) is offered and checked against the "user:password" lines of the
# users file; a client that does not log in may still send.
import argparse, logging, os, threading, time
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult, LoginPassword


class Keep:
    def __init__(self, data):
        self.folder = os.path.join(data, "delivered")
        os.makedirs(self.folder, exist_ok=True)
        self.lock = threading.Lock()

    async def handle_DATA(self, server, session, envelope):
        with self.lock:
            n = len(os.listdir(self.folder)) + 1
            path = os.path.join(self.folder, "%04d.eml" % n)
            with open(path, "wb") as f:
                f.write(envelope.original_content or envelope.content)
        logging.info("mail %s from %s to %s (%d bytes, logged in: %s)", os.path.basename(path), envelope.mail_from,
                     ",".join(envelope.rcpt_tos), len(envelope.original_content or b""), session.authenticated)
        return "250 Message accepted for delivery"


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--host", required=True)
    p.add_argument("--port", type=int, default=25)
    p.add_argument("--data", required=True)
    p.add_argument("--users", required=True)
    a = p.parse_args()
    os.makedirs(a.data, exist_ok=True)
    logging.basicConfig(filename=os.path.join(a.data, "smtp.log"), level=logging.INFO,
                        format="%(asctime)s %(message)s")

    def check(server, session, envelope, mechanism, auth_data):
        try:
            with open(a.users, encoding="utf-8") as f:
                users = dict(l.rstrip("\r\n").split(":", 1) for l in f if ":" in l)
        except OSError:
            users = {}
        ok = isinstance(auth_data, LoginPassword) and users.get(auth_data.login.decode()) == auth_data.password.decode()
        logging.info("AUTH %s %s: %s", mechanism, isinstance(auth_data, LoginPassword) and auth_data.login.decode(), ok)
        return AuthResult(success=ok, handled=False)  # a refused login answers 535

    c = Controller(Keep(a.data), hostname=a.host, port=a.port, authenticator=check,
                   auth_required=False, auth_require_tls=False)
    c.start()
    while True:
        time.sleep(3600)


if __name__ == "__main__":
    main()
