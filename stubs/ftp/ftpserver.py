# Stand-in for the FTP hosts of 012 GoPlusService (STEF delivery notes, machine drivers 01/05/06):
# Debian's pyftpdlib on 127.0.0.1, with the one thing those hosts do that pyftpdlib refuses:
# a name list (NLST) of a wildcard such as "dir/*.csv" or "dir/????????_???_OUT.CSV" lists the
# folder's entries matching it (case-insensitive, as the Windows hosts match).
#   /usr/bin/python3 stubs/ftp/ftpserver.py -i 127.0.0.1 -p PORT -d DIR -u user -P pass
import argparse
import fnmatch
import glob
import logging
import os

from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer


class WildcardHandler(FTPHandler):
    def ftp_NLST(self, path):
        folder, mask = os.path.split(path)
        if not glob.has_magic(mask) or not self.fs.isdir(folder):
            return FTPHandler.ftp_NLST(self, path)
        names = sorted(n for n in self.fs.listdir(folder)
                       if fnmatch.fnmatch(n.lower(), mask.lower()))
        data = "".join(n + "\r\n" for n in names).encode("utf8")
        self.push_dtp_data(data, cmd="NLST")
        return path


def main():
    parser = argparse.ArgumentParser()
    parser.add_argument("-i", default="127.0.0.1")
    parser.add_argument("-p", type=int, required=True)
    parser.add_argument("-d", required=True)
    parser.add_argument("-u", required=True)
    parser.add_argument("-P", required=True)
    args = parser.parse_args()
    logging.basicConfig(level=logging.WARNING)  # quiet: one line per command otherwise
    authorizer = DummyAuthorizer()
    authorizer.add_user(args.u, args.P, args.d, perm="elradfmwMT")
    WildcardHandler.authorizer = authorizer
    FTPServer((args.i, args.p), WildcardHandler).serve_forever()


if __name__ == "__main__":
    main()
