#!/usr/bin/env bash
# Starts the mail servers that the tests and the example use, on 127.0.0.1: Dovecot POP3 on port
# 11110 and aiosmtpd SMTP on port 12525. Both use the one Maildir /tmp/galvevik-mail/Maildir and do
# their mail work as nobody. Any user name logs in to POP3 with the password "secret".
# A server that is already listening is left as it is, so the script can run again.
set -e
WORK=/tmp/galvevik-mail
POP3_PORT=11110
SMTP_PORT=12525

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

mkdir -p "$WORK"/Maildir/new "$WORK"/Maildir/cur "$WORK"/Maildir/tmp
chown -R nobody:nogroup "$WORK/Maildir"

if ! listening $POP3_PORT; then
  cat > "$WORK/dovecot.conf" <<EOF
protocols = pop3
listen = 127.0.0.1
base_dir = $WORK/run
state_dir = $WORK/state
log_path = $WORK/dovecot.log
ssl = no
disable_plaintext_auth = no
mail_location = maildir:$WORK/Maildir
passdb {
  driver = static
  args = password=secret
}
userdb {
  driver = static
  args = uid=nobody gid=nogroup
}
service pop3-login {
  inet_listener pop3 {
    port = $POP3_PORT
  }
}
EOF
  dovecot -c "$WORK/dovecot.conf"
fi

if ! listening $SMTP_PORT; then
  setsid /usr/bin/python3 -m aiosmtpd -l 127.0.0.1:$SMTP_PORT -c aiosmtpd.handlers.Mailbox "$WORK/Maildir" \
    > "$WORK/aiosmtpd.log" 2>&1 < /dev/null &
fi

for i in $(seq 50); do
  listening $POP3_PORT && listening $SMTP_PORT && exit 0
  sleep 0.2
done
echo "The mail servers did not start; their logs are in $WORK." >&2
exit 1
