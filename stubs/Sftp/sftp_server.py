# Stand-in SFTP server for the jobs that use SFTP (ZalsaLioExternalSyncFTP through SSH.NET, ZalsaLioExternalSyncPeppolFTPExp Peppol export): a
# small server on Debian's python3-paramiko. Users are the "user:password" lines of DATA/users
# (read at each login); a user sees his home DATA/<user>/ as "/", the folder a run fills and reads.
# The host key is made at the first start (DATA/sftp_host_key). Every request is recorded in
# DATA/sftp.log.
import argparse, logging, os, socket, threading
import paramiko
from paramiko import SFTPAttributes, SFTPHandle, SFTPServer, SFTPServerInterface, SFTP_OK

log = logging.getLogger("sftp")


def read_users(data):
    try:
        with open(os.path.join(data, "users"), encoding="utf-8") as f:
            return dict(l.rstrip("\r\n").split(":", 1) for l in f if ":" in l)
    except OSError:
        return {}


class Server(paramiko.ServerInterface):
    def __init__(self, data):
        self.data, self.user = data, None

    def get_allowed_auths(self, username):
        return "password"

    def check_auth_password(self, username, password):
        ok = read_users(self.data).get(username) == password
        log.info("login %s: %s", username, ok)
        if not ok:
            return paramiko.AUTH_FAILED
        self.user = username
        return paramiko.AUTH_SUCCESSFUL

    def check_channel_request(self, kind, chanid):
        return paramiko.OPEN_SUCCEEDED if kind == "session" else paramiko.OPEN_FAILED_ADMINISTRATIVELY_PROHIBITED


def errno_reply(e):
    return SFTPServer.convert_errno(e.errno)


class Handle(SFTPHandle):
    def stat(self):
        try:
            return SFTPAttributes.from_stat(os.fstat((self.readfile or self.writefile).fileno()))
        except OSError as e:
            return errno_reply(e)

    def chattr(self, attr):
        return SFTP_OK


class Folder(SFTPServerInterface):
    """The user's home as the whole file tree; each request is logged."""

    def __init__(self, server, *args, **kwargs):
        super().__init__(server, *args, **kwargs)
        self.home = os.path.join(server.data, server.user)
        os.makedirs(self.home, exist_ok=True)

    def canonicalize(self, path):
        return os.path.normpath("/" + (path or "")).replace("//", "/")

    def local(self, path):
        return os.path.join(self.home, self.canonicalize(path).lstrip("/"))

    def list_folder(self, path):
        log.info("list %s", path)
        try:
            folder = self.local(path)
            return [SFTPAttributes.from_stat(os.stat(os.path.join(folder, n)), n) for n in sorted(os.listdir(folder))]
        except OSError as e:
            return errno_reply(e)

    def stat(self, path):
        log.info("stat %s", path)
        try:
            return SFTPAttributes.from_stat(os.stat(self.local(path)))
        except OSError as e:
            return errno_reply(e)

    lstat = stat

    def open(self, path, flags, attr):
        log.info("open %s flags %#x", path, flags)
        try:
            fd = os.open(self.local(path), flags | getattr(os, "O_BINARY", 0), 0o644)
            mode = "ab" if flags & os.O_APPEND else ("r+b" if flags & os.O_RDWR else ("wb" if flags & os.O_WRONLY else "rb"))
            f = os.fdopen(fd, mode)
        except OSError as e:
            return errno_reply(e)
        h = Handle(flags)
        h.filename = self.local(path)
        if mode != "wb":
            h.readfile = f
        if mode != "rb":
            h.writefile = f
        return h

    def remove(self, path):
        log.info("remove %s", path)
        try:
            os.remove(self.local(path))
        except OSError as e:
            return errno_reply(e)
        return SFTP_OK

    def rename(self, oldpath, newpath):
        log.info("rename %s -> %s", oldpath, newpath)
        try:
            if os.path.exists(self.local(newpath)):
                return SFTPServer.convert_errno(17)
            os.rename(self.local(oldpath), self.local(newpath))
        except OSError as e:
            return errno_reply(e)
        return SFTP_OK

    def posix_rename(self, oldpath, newpath):
        log.info("posix-rename %s -> %s", oldpath, newpath)
        try:
            os.replace(self.local(oldpath), self.local(newpath))
        except OSError as e:
            return errno_reply(e)
        return SFTP_OK

    def mkdir(self, path, attr):
        log.info("mkdir %s", path)
        try:
            os.mkdir(self.local(path))
        except OSError as e:
            return errno_reply(e)
        return SFTP_OK

    def rmdir(self, path):
        log.info("rmdir %s", path)
        try:
            os.rmdir(self.local(path))
        except OSError as e:
            return errno_reply(e)
        return SFTP_OK

    def chattr(self, path, attr):
        return SFTP_OK


def serve(conn, key, data):
    t = paramiko.Transport(conn)
    t.add_server_key(key)
    t.set_subsystem_handler("sftp", SFTPServer, Folder)
    try:
        t.start_server(server=Server(data))
        while t.is_active():
            t.join(1)
    except Exception as e:
        log.info("session ended: %s", e)


def main():
    p = argparse.ArgumentParser()
    p.add_argument("--host", required=True)
    p.add_argument("--port", type=int, default=22)
    p.add_argument("--data", required=True)
    a = p.parse_args()
    os.makedirs(a.data, exist_ok=True)
    logging.basicConfig(filename=os.path.join(a.data, "sftp.log"), level=logging.INFO,
                        format="%(asctime)s %(name)s %(message)s")
    logging.getLogger("paramiko").setLevel(logging.WARNING)
    keyfile = os.path.join(a.data, "sftp_host_key")
    if not os.path.exists(keyfile):
        paramiko.RSAKey.generate(2048).write_private_key_file(keyfile)
    key = paramiko.RSAKey(filename=keyfile)
    s = socket.socket(socket.AF_INET, socket.SOCK_STREAM)
    s.setsockopt(socket.SOL_SOCKET, socket.SO_REUSEADDR, 1)
    s.bind((a.host, a.port))
    s.listen(16)
    while True:
        conn, _ = s.accept()
        threading.Thread(target=serve, args=(conn, key, a.data), daemon=True).start()


if __name__ == "__main__":
    main()
