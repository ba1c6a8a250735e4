#!/usr/bin/python3
"""STAND-IN for the program's archive server, which can't be had here.

Serves one folder over FTP on 127.0.0.1 with pyftpdlib (Debian's python3-pyftpdlib), for one user,
so that Comunicazione.Web can download, upload and size files as it does against the archive.
Usage: archivio.py FOLDER PORT USER PASSWORD
"""
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer



class Handler(FTPHandler):
    def ftp_SIZE(self, path):
        # The program's FTP client asks SIZE without a TYPE command first: answer it in binary.
        self._current_type = "i"
        return super().ftp_SIZE(path)


folder, port, user, password = sys.argv[1], int(sys.argv[2]), sys.argv[3], sys.argv[4]
authorizer = DummyAuthorizer()
authorizer.add_user(user, password, folder, perm="elradfmw")
Handler.authorizer = authorizer
FTPServer(("127.0.0.1", port), Handler).serve_forever()
