#!/usr/bin/python3
"""Stand-in for the update FTP server (files.m9.cdnhost.example), which cannot be had here:
Debian's pyftpdlib serving FOLDER, read-only, with the user name and password that
OnlineUpdate.aspx.cs holds.

Usage: ftp.py FOLDER [PORT]   (port 21 by default)
"""
import sys

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer

authorizer = DummyAuthorizer()
authorizer.add_user("ftpUser", "FTP_PASSWORD_PLACEHOLDER", sys.argv[1], perm="elr")
FTPHandler.authorizer = authorizer
FTPServer(("127.0.0.1", int(sys.argv[2]) if len(sys.argv) > 2 else 21), FTPHandler).serve_forever()
