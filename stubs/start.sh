#!/bin/bash
# Starts the stand-ins on 127.0.0.1: the HTTP feed/client server (stubs/FeedServer, port 8099,
# files in run/stub/feeds, posts stored in run/stub/recibidos), an FTP server (pyftpdlib, port
# 2121, user ftplog/ftplog, folder run/ftp) and an SFTP server (openssh, port 2222, user
# sftpuser, password sftpuser or the key run/sftp/id_rsa, home /home/sftpuser).
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$(pwd)
mkdir -p run/stub/feeds run/stub/recibidos run/ftp/logs run/sftp
/usr/bin/python3 -c 'import pyftpdlib' 2>/dev/null || apt-get install -y -qq python3-pyftpdlib >/dev/null
command -v sshd >/dev/null || [ -x /usr/sbin/sshd ] || apt-get install -y -qq openssh-server >/dev/null
dotnet build -v q stubs/FeedServer/FeedServer.vbproj -o run/stub/bin >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/8099) 2>/dev/null; then
  (cd run/stub && nohup mono bin/FeedServer.exe http://127.0.0.1:8099/ feeds recibidos >feedserver.log 2>&1 &)
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/2121) 2>/dev/null; then
  # pyftpdlib, with SIZE answered in ASCII mode too (the transmitter checks the size after STOR).
  (nohup /usr/bin/python3 -c '
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler
from pyftpdlib.servers import FTPServer
class H(FTPHandler):
    def ftp_SIZE(self, path):
        self._current_type = "i"
        return FTPHandler.ftp_SIZE(self, path)
a = DummyAuthorizer(); a.add_user("ftplog", "ftplog", sys.argv[1], perm="elradfmwMT"); H.authorizer = a
FTPServer(("127.0.0.1", 2121), H).serve_forever()' "$ROOT/run/ftp" >run/ftp.log 2>&1 &)
fi
id sftpuser >/dev/null 2>&1 || useradd -m -s /bin/bash sftpuser
echo 'sftpuser:sftpuser' | chpasswd
[ -f run/sftp/id_rsa ] || ssh-keygen -q -t rsa -m PEM -N '' -f run/sftp/id_rsa
mkdir -p /home/sftpuser/.ssh && cp run/sftp/id_rsa.pub /home/sftpuser/.ssh/authorized_keys
chown -R sftpuser /home/sftpuser/.ssh && chmod 700 /home/sftpuser/.ssh && chmod 600 /home/sftpuser/.ssh/authorized_keys
if ! (exec 3<>/dev/tcp/127.0.0.1/2222) 2>/dev/null; then
  mkdir -p /run/sshd; ssh-keygen -A >/dev/null
  /usr/sbin/sshd -p 2222 -o ListenAddress=127.0.0.1 -o PasswordAuthentication=yes
fi
for p in 8099 2121 2222; do
  for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/$p) 2>/dev/null && break; sleep 1; done
done
