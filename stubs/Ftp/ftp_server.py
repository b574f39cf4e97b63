# Stand-in FTP server for the jobs that use FTP (ZalsaLioExternalSyncFTP, ZalsaLioExternalSyncFileDownload with FTPS, RekylFtp, Symbrio, Pyramid,
# Ocabskador, supplier invoice 61): a start wrapper around Debian's python3-pyftpdlib. Users are
# the "user:password" lines of DATA/users (read at each login); a user's home is DATA/<user>/, the
# folder a run fills and reads. With --cert it also takes explicit TLS (AUTH TLS) on the same port.
# Every command and reply is recorded in DATA/ftp.log.
import argparse, logging, os
from pyftpdlib.authorizers import DummyAuthorizer, AuthenticationFailed
from pyftpdlib.handlers import FTPHandler, TLS_FTPHandler
from pyftpdlib.servers import FTPServer


def read_users(data):
    try:
        with open(os.path.join(data, "users"), encoding="utf-8") as f:
            return dict(l.rstrip("\r\n").split(":", 1) for l in f if ":" in l)
    except OSError:
        return {}


class FolderAuthorizer(DummyAuthorizer):
    def __init__(self, data):
        super().__init__()
        self.data = data

    def validate_authentication(self, username, password, handler):
        if read_users(self.data).get(username) != password:
            raise AuthenticationFailed("Authentication failed.")
        home = os.path.join(self.data, username)
        os.makedirs(home, exist_ok=True)
        if self.has_user(username):
            self.remove_user(username)
        self.add_user(username, password, home, perm="elradfmwMT")


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--host", required=True)
    p.add_argument("--port", type=int, default=21)
    p.add_argument("--data", required=True)
    p.add_argument("--cert")
    a = p.parse_args()
    os.makedirs(a.data, exist_ok=True)
    logging.basicConfig(filename=os.path.join(a.data, "ftp.log"), level=logging.DEBUG,
                        format="%(asctime)s %(message)s")
    handler = TLS_FTPHandler if a.cert else FTPHandler
    if a.cert:
        handler.certfile = a.cert
    handler.authorizer = FolderAuthorizer(a.data)
    FTPServer((a.host, a.port), handler).serve_forever()


if __name__ == "__main__":
    main()
