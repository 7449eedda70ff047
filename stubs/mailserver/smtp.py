#!/usr/bin/python3
"""Stand-in SMTP server for trying and testing Mailer and MailLibrary, not part of the product.

Started by start.sh beside it. Built on Debian's python3-aiosmtpd: serves SMTP on --port and SMTP
over TLS from the first byte on --tls-port, both on 127.0.0.1, and takes only the one account
given, through AUTH LOGIN. Every message it accepts is stored in --maildir (the one that dovecot
serves), with a Return-Path line and a Delivered-To line for each recipient of the envelope put
in front, as a local delivery agent does.
"""
import argparse
import asyncio
import os
import pwd
import ssl
import time

from aiosmtpd.smtp import SMTP, AuthResult, LoginPassword


class MaildirHandler:
    def __init__(self, maildir):
        self.maildir = maildir
        self.count = 0

    async def handle_DATA(self, server, session, envelope):
        lines = ["Return-Path: <%s>\r\n" % envelope.mail_from]
        lines += ["Delivered-To: <%s>\r\n" % rcpt for rcpt in envelope.rcpt_tos]
        self.count += 1
        name = "%d.M%dP%dQ%d.localhost" % (time.time(), time.time_ns() // 1000 % 1000000, os.getpid(), self.count)
        tmp = os.path.join(self.maildir, "tmp", name)
        with open(tmp, "wb") as f:
            f.write("".join(lines).encode("ascii") + envelope.original_content)
        dovecot = pwd.getpwnam("dovecot")
        os.chown(tmp, dovecot.pw_uid, dovecot.pw_gid)
        os.rename(tmp, os.path.join(self.maildir, "new", name))
        return "250 OK stored as " + name


def main():
    parser = argparse.ArgumentParser()
    for option in ("--maildir", "--user", "--password", "--cert", "--key"):
        parser.add_argument(option, required=True)
    parser.add_argument("--port", type=int, required=True)
    parser.add_argument("--tls-port", type=int, required=True)
    args = parser.parse_args()

    def authenticator(server, session, envelope, mechanism, auth_data):
        ok = (isinstance(auth_data, LoginPassword)
              and auth_data.login == args.user.encode() and auth_data.password == args.password.encode())
        return AuthResult(success=ok, handled=False)

    handler = MaildirHandler(args.maildir)

    def factory():
        return SMTP(handler, hostname="localhost", authenticator=authenticator,
                    auth_required=True, auth_require_tls=False)

    context = ssl.create_default_context(ssl.Purpose.CLIENT_AUTH)
    context.load_cert_chain(args.cert, args.key)
    loop = asyncio.new_event_loop()
    loop.run_until_complete(loop.create_server(factory, "127.0.0.1", args.port))
    loop.run_until_complete(loop.create_server(factory, "127.0.0.1", args.tls_port, ssl=context))
    loop.run_forever()


if __name__ == "__main__":
    main()
