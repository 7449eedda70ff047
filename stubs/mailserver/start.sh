#!/usr/bin/env bash
# Stand-in mail server for trying and testing Mailer and MailLibrary on this machine, not part
# of the product. Starts, on 127.0.0.1 only, Debian's dovecot serving POP3 and POP3 over TLS,
# and smtp.py beside this file (Debian's python3-aiosmtpd) serving SMTP with AUTH LOGIN and SMTP
# over TLS; what SMTP accepts lands in the Maildir that dovecot serves. One account. The TLS
# certificate is for localhost, signed by a throwaway CA made here and trusted by the system and
# Mono. Run as root; run again to restart with an empty mailbox. Needs dovecot-pop3d,
# python3-aiosmtpd, openssl and mono-devel (cert-sync).
set -euo pipefail

DIR=${MAILSERVER_DIR:-/tmp/mailserver-stub}
USER_NAME=tester
PASSWORD=secret
POP3_PORT=10110
POP3S_PORT=10995
SMTP_PORT=10025
SMTPS_PORT=10465
here=$(cd "$(dirname "$0")" && pwd)

# Stop what an earlier run left.
[ -f "$DIR/run/master.pid" ] && kill "$(cat "$DIR/run/master.pid")" 2>/dev/null || true
[ -f "$DIR/smtp.pid" ] && kill "$(cat "$DIR/smtp.pid")" 2>/dev/null || true
sleep 1
rm -rf "$DIR"
mkdir -p "$DIR/run" "$DIR/state" "$DIR/Maildir/new" "$DIR/Maildir/cur" "$DIR/Maildir/tmp"

# Throwaway CA and a certificate for DNS:localhost; no key leaves $DIR.
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj "/CN=Mailserver stub CA" \
    -keyout "$DIR/ca.key" -out "$DIR/ca.crt" 2>/dev/null
openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" \
    -keyout "$DIR/server.key" -out "$DIR/server.csr" 2>/dev/null
printf 'subjectAltName=DNS:localhost\nextendedKeyUsage=serverAuth\n' > "$DIR/server.ext"
openssl x509 -req -in "$DIR/server.csr" -CA "$DIR/ca.crt" -CAkey "$DIR/ca.key" -CAcreateserial \
    -days 2 -extfile "$DIR/server.ext" -out "$DIR/server.crt" 2>/dev/null
cp "$DIR/ca.crt" /usr/local/share/ca-certificates/mailserver-stub-ca.crt
update-ca-certificates --fresh >/dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1

echo "$USER_NAME:{PLAIN}$PASSWORD" > "$DIR/passwd"
chown -R dovecot:dovecot "$DIR/Maildir"
cat > "$DIR/dovecot.conf" <<EOF
protocols = pop3
listen = 127.0.0.1
base_dir = $DIR/run
state_dir = $DIR/state
log_path = $DIR/dovecot.log
first_valid_uid = $(id -u dovecot)
auth_mechanisms = plain
disable_plaintext_auth = no
ssl = yes
ssl_cert = <$DIR/server.crt
ssl_key = <$DIR/server.key
mail_location = maildir:$DIR/Maildir
pop3_uidl_format = %g
passdb {
  driver = passwd-file
  args = $DIR/passwd
}
userdb {
  driver = static
  args = uid=dovecot gid=dovecot home=$DIR
}
service pop3-login {
  inet_listener pop3 {
    port = $POP3_PORT
  }
  inet_listener pop3s {
    port = $POP3S_PORT
    ssl = yes
  }
}
EOF
dovecot -c "$DIR/dovecot.conf"

nohup /usr/bin/python3 "$here/smtp.py" --maildir "$DIR/Maildir" --user "$USER_NAME" --password "$PASSWORD" \
    --port "$SMTP_PORT" --tls-port "$SMTPS_PORT" --cert "$DIR/server.crt" --key "$DIR/server.key" \
    > "$DIR/smtp.log" 2>&1 &
echo $! > "$DIR/smtp.pid"

for port in $POP3_PORT $POP3S_PORT $SMTP_PORT $SMTPS_PORT; do
    for _ in $(seq 50); do
        (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break
        sleep 0.2
    done
    (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null || { echo "mail server: port $port did not open" >&2; exit 1; }
done
echo "mail server: POP3 $POP3_PORT, POP3 over TLS $POP3S_PORT, SMTP $SMTP_PORT, SMTP over TLS $SMTPS_PORT on localhost; account $USER_NAME / $PASSWORD; Maildir $DIR/Maildir"
