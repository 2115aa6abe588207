# Test FTPS server for the file-exchange tests: explicit TLS (AUTH TLS) on 127.0.0.1, one user,
# a self-signed certificate made on first start.  Usage: ftps_server.py ROOT PORT CERT USER PASSWORD
import os
import sys
from OpenSSL import crypto
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer

root, port, cert, user, password = sys.argv[1], int(sys.argv[2]), sys.argv[3], sys.argv[4], sys.argv[5]
if not os.path.exists(cert):
    key = crypto.PKey()
    key.generate_key(crypto.TYPE_RSA, 2048)
    x509 = crypto.X509()
    x509.set_version(2)
    x509.get_subject().CN = "127.0.0.1"
    x509.set_serial_number(1)
    x509.gmtime_adj_notBefore(-3600)
    x509.gmtime_adj_notAfter(30 * 86400)
    x509.set_issuer(x509.get_subject())
    x509.set_pubkey(key)
    x509.add_extensions([crypto.X509Extension(b"subjectAltName", False, b"IP:127.0.0.1"),
                         crypto.X509Extension(b"basicConstraints", True, b"CA:TRUE")])
    x509.sign(key, "sha256")
    with open(cert, "wb") as f:
        f.write(crypto.dump_certificate(crypto.FILETYPE_PEM, x509) + crypto.dump_privatekey(crypto.FILETYPE_PEM, key))

authorizer = DummyAuthorizer()
authorizer.add_user(user, password, root, perm="elradfmwMT")
TLS_FTPHandler.certfile = cert
TLS_FTPHandler.authorizer = authorizer
TLS_FTPHandler.tls_control_required = True
TLS_FTPHandler.tls_data_required = True
server = FTPServer(("127.0.0.1", port), TLS_FTPHandler)
print("ready", flush=True)
server.serve_forever()
