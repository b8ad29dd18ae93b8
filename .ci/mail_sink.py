"""Handler of the tests' SMTP sink (aiosmtpd -c mail_sink.TlsMailbox <Maildir>, started by servers.sh with STARTTLS):
keeps each mail in the Maildir as aiosmtpd.handlers.Mailbox does, takes any login (aiosmtpd offers AUTH only once the
session is encrypted) and notes in an X-TLS header the TLS version the mail came over ("none" for a plain session)."""
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult, LoginPassword


class TlsMailbox(Mailbox):
    async def auth_LOGIN(self, server, args):
        login = await server.challenge_auth(server.AuthLoginUsernameChallenge)
        password = await server.challenge_auth(server.AuthLoginPasswordChallenge)
        return AuthResult(success=True, auth_data=LoginPassword(login, password))

    def prepare_message(self, session, envelope):
        message = super().prepare_message(session, envelope)
        message['X-TLS'] = session.ssl['ssl_object'].version() if session.ssl else 'none'
        return message
