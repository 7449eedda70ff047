#!/usr/bin/env bash
# Builds every project and runs every test: installs the Debian packages they need, starts the
# stand-in mail server of stubs/mailserver, then runs the tests under Mono in an X display.
# Run as root. Test projects run one after another (-m:1), as they share the one mailbox.
set -euo pipefail
cd "$(dirname "$0")"
apt-get update
DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel xvfb xauth dovecot-pop3d python3-aiosmtpd openssl
bash stubs/mailserver/start.sh
MONO_IOMAP=all xvfb-run -a dotnet test MailTool.sln -m:1
