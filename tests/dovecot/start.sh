#!/usr/bin/env bash
# Starts the tests' POP3 server (dovecot, configured by dovecot.conf beside this script) unless
# it already listens on 127.0.0.1:11110. Mail lives under /tmp/fenrevel-pop3/mail.
here="$(cd "$(dirname "$0")" && pwd)"
(exec 3<>/dev/tcp/127.0.0.1/11110) 2>/dev/null && exit 0
mkdir -p /tmp/fenrevel-pop3/run /tmp/fenrevel-pop3/mail/fenrevel/new /tmp/fenrevel-pop3/mail/fenrevel/cur /tmp/fenrevel-pop3/mail/fenrevel/tmp
# Dovecot reads and deletes the mail as nobody; the tests write files into new/.
chown -R nobody:nogroup /tmp/fenrevel-pop3/mail
cp "$here/users" /tmp/fenrevel-pop3/users
dovecot -c "$here/dovecot.conf"
for i in $(seq 1 50); do (exec 3<>/dev/tcp/127.0.0.1/11110) 2>/dev/null && exit 0; sleep 0.1; done
echo "dovecot did not start; see /tmp/fenrevel-pop3/dovecot.log" >&2
exit 1
