# Stand-in for the vendor's update FTP server: python3-pyftpdlib serving one folder to one
# read-only user, as `python3 -m pyftpdlib` does. Like the servers the program was written
# against, it answers SIZE in ASCII mode too: Mono's FtpWebRequest asks a file's size
# (Infra.FTPFileExist) without switching to binary first.
# Usage: server.py ADDRESS PORT FOLDER USER PASSWORD
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.log import config_logging
from pyftpdlib.servers import FTPServer


class Handler(FTPHandler):
    def ftp_SIZE(self, path):
        kept, self._current_type = self._current_type, 'i'
        try:
            return FTPHandler.ftp_SIZE(self, path)
        finally:
            self._current_type = kept


address, port, folder, user, password = sys.argv[1:6]
Handler.authorizer = DummyAuthorizer()
Handler.authorizer.add_user(user, password, folder)
config_logging()
FTPServer((address, int(port)), Handler).serve_forever()
