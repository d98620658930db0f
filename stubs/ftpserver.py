# Stand-in for the hospital's document FTP server: pyftpdlib, with LIST answered in DOS style (date, time, size, name).
import os, sys, time
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.filesystems import AbstractedFS
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class DosListingFS(AbstractedFS):
    def format_list(self, basedir, listing, ignore_err=True):
        for name in listing:
            st = os.stat(os.path.join(basedir, name))
            size = "<DIR>" if os.path.isdir(os.path.join(basedir, name)) else str(st.st_size)
            stamp = time.strftime("%m-%d-%y  %I:%M%p", time.localtime(st.st_mtime))
            yield ("%s  %s %s%s" % (stamp, size, name, os.linesep)).encode("utf8")


if __name__ == "__main__":
    port, root, user, password = sys.argv[1:5]
    os.makedirs(root, exist_ok=True)
    authorizer = DummyAuthorizer()
    authorizer.add_user(user, password, root, perm="elradfmw")
    FTPHandler.authorizer = authorizer
    FTPHandler.abstracted_fs = DosListingFS
    FTPServer(("127.0.0.1", int(port)), FTPHandler).serve_forever()
