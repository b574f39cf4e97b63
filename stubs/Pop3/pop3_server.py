# Stand-in POP3 server for the sync loop's type 13 (mail with XML attachments -> matter rows),
# written from the calls of its client (MailKit's Pop3Client: Connect, Authenticate with
# USER/PASS, Count, GetMessage, DeleteMessage, Disconnect). Users are the "user:password" lines
# of the users file; a user's maildrop is DATA/<user>/*.eml (in name order), which a run fills.
# Messages marked with DELE are removed at QUIT. Every command is recorded in DATA/pop3.log
# (passwords left out).
import argparse, logging, os, socketserver

log = logging.getLogger("pop3")


class Session(socketserver.StreamRequestHandler):
    def say(self, line):
        self.wfile.write((line + "\r\n").encode())

    def handle(self):
        a = self.server.args
        user, drop, deleted = None, None, set()
        self.say("+OK POP3 stand-in ready")
        while True:
            raw = self.rfile.readline()
            if not raw:
                return
            cmd, _, arg = raw.decode("utf-8", "replace").strip().partition(" ")
            cmd = cmd.upper()
            log.info("%s %s", cmd, "***" if cmd == "PASS" else arg)
            if cmd == "CAPA":
                self.say("+OK Capability list follows")
                for c in ("USER", "UIDL", "TOP", "."):
                    self.say(c)
            elif cmd == "USER":
                user = arg
                self.say("+OK")
            elif cmd == "PASS" and drop is None:
                try:
                    with open(a.users, encoding="utf-8") as f:
                        users = dict(l.rstrip("\r\n").split(":", 1) for l in f if ":" in l)
                except OSError:
                    users = {}
                if user is None or users.get(user) != arg:
                    self.say("-ERR [AUTH] invalid user or password")
                    continue
                folder = os.path.join(a.data, user)
                os.makedirs(folder, exist_ok=True)
                drop = [os.path.join(folder, n) for n in sorted(os.listdir(folder)) if n.endswith(".eml")]
                self.say("+OK maildrop has %d messages" % len(drop))
            elif cmd == "QUIT":
                for i in sorted(deleted):
                    os.remove(drop[i])
                    log.info("removed %s", drop[i])
                self.say("+OK bye")
                return
            elif cmd == "NOOP":
                self.say("+OK")
            elif drop is None:
                self.say("-ERR not logged in")
            elif cmd == "STAT":
                live = [i for i in range(len(drop)) if i not in deleted]
                self.say("+OK %d %d" % (len(live), sum(os.path.getsize(drop[i]) for i in live)))
            elif cmd in ("LIST", "UIDL"):
                value = (lambda i: os.path.getsize(drop[i])) if cmd == "LIST" else (lambda i: os.path.basename(drop[i]))
                if arg:
                    i = self.index(arg, drop, deleted)
                    self.say("+OK %d %s" % (i + 1, value(i)) if i is not None else "-ERR no such message")
                else:
                    self.say("+OK")
                    for i in range(len(drop)):
                        if i not in deleted:
                            self.say("%d %s" % (i + 1, value(i)))
                    self.say(".")
            elif cmd in ("RETR", "TOP"):
                parts = arg.split()
                i = self.index(parts[0] if parts else "", drop, deleted)
                if i is None:
                    self.say("-ERR no such message")
                    continue
                with open(drop[i], "rb") as f:
                    lines = f.read().decode("latin-1").splitlines()
                if cmd == "TOP":
                    blank = lines.index("") if "" in lines else len(lines)
                    lines = lines[:blank + 1 + int(parts[1] if len(parts) > 1 else 0)]
                self.say("+OK message follows")
                for l in lines:
                    self.wfile.write((("." + l) if l.startswith(".") else l).encode("latin-1") + b"\r\n")
                self.say(".")
            elif cmd == "DELE":
                i = self.index(arg, drop, deleted)
                if i is None:
                    self.say("-ERR no such message")
                else:
                    deleted.add(i)
                    self.say("+OK message %d deleted" % (i + 1))
            elif cmd == "RSET":
                deleted.clear()
                self.say("+OK")
            else:
                self.say("-ERR unknown command")

    @staticmethod
    def index(arg, drop, deleted):
        try:
            i = int(arg) - 1
        except ValueError:
            return None
        return i if 0 <= i < len(drop) and i not in deleted else None


class Server(socketserver.ThreadingTCPServer):
    allow_reuse_address = True
    daemon_threads = True


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--host", required=True)
    p.add_argument("--port", type=int, default=110)
    p.add_argument("--data", required=True)
    p.add_argument("--users", required=True)
    a = p.parse_args()
    os.makedirs(a.data, exist_ok=True)
    logging.basicConfig(filename=os.path.join(a.data, "pop3.log"), level=logging.INFO,
                        format="%(asctime)s %(message)s")
    s = Server((a.host, a.port), Session)
    s.args = a
    s.serve_forever()


if __name__ == "__main__":
    main()
