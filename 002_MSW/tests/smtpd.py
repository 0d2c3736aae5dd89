# SMTP server for the tests (aiosmtpd): smtpd.py PORT none|starttls|ssl; prints "ready", then a line a
# mail: MAIL sender recipients(comma-separated) message(base64). Logon user/pass by PLAIN, LOGIN or CRAM-MD5; a self-signed certificate for TLS; a recipient
# beginning with "reject" is refused with 550.
import base64, hmac, logging, ssl, subprocess, sys, tempfile, time, warnings
from aiosmtpd.controller import Controller
from aiosmtpd.smtp import AuthResult

class Handler:
    async def handle_RCPT(self, server, session, envelope, address, options):
        if address.startswith('reject'):
            return '550 5.1.1 rejected'
        envelope.rcpt_tos.append(address)
        return '250 OK'

    async def handle_DATA(self, server, session, envelope):
        print('MAIL', envelope.mail_from, ','.join(envelope.rcpt_tos), base64.b64encode(envelope.content).decode(), flush=True)
        return '250 OK'

    async def auth_CRAM__MD5(self, server, args):
        challenge = b'<1.1@127.0.0.1>'
        login, digest = (await server.challenge_auth(challenge)).split()
        return AuthResult(success=login == b'user' and digest == hmac.new(b'pass', challenge, 'md5').hexdigest().encode(),
                          handled=False)

def authenticator(server, session, envelope, mechanism, data):
    return AuthResult(success=(data.login, data.password) == (b'user', b'pass'), handled=False)

logging.disable()
warnings.simplefilter('ignore')
port, mode = int(sys.argv[1]), sys.argv[2]
folder = tempfile.mkdtemp()
subprocess.run(['openssl', 'req', '-x509', '-newkey', 'rsa:2048', '-nodes', '-subj', '/CN=localhost', '-days', '1',
                '-keyout', folder + '/key.pem', '-out', folder + '/cert.pem'], check=True, capture_output=True)
context = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
context.load_cert_chain(folder + '/cert.pem', folder + '/key.pem')
Controller(Handler(), hostname='127.0.0.1', port=port, authenticator=authenticator, auth_require_tls=False,
           ssl_context=context if mode == 'ssl' else None,
           tls_context=context if mode == 'starttls' else None).start()
print('ready', flush=True)
time.sleep(120)
