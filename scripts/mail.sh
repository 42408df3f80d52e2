#!/usr/bin/env bash
# Starts the mail servers of the notification and bug-by-mail jobs on 127.0.0.1 (installs nothing; needs Debian's
# python3-aiosmtpd and dovecot-pop3d): aiosmtpd on port $SMTP_PORT (default 25, the port System.Web.Mail uses)
# writing each message to the Maildir /tmp/zalterex-mail/smtp, and dovecot with scripts/dovecot.conf (POP3 on
# port 1110, user "bugs", Maildir /tmp/zalterex-mail/pop3/bugs/Maildir).
set -euo pipefail
cd "$(dirname "$0")/.."
root=/tmp/zalterex-mail
port=${SMTP_PORT:-25}
open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
mkdir -p $root/smtp/{tmp,new,cur} $root/pop3/bugs/Maildir/{tmp,new,cur}
chown -R mail:mail $root/pop3
if ! open "$port"; then
  setsid nohup /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$port" -c aiosmtpd.handlers.Mailbox $root/smtp > $root/smtpd.log 2>&1 &
fi
open 1110 || dovecot -c "$PWD/scripts/dovecot.conf"
for i in $(seq 30); do open "$port" && open 1110 && break; sleep 1; done
open "$port" || { cat $root/smtpd.log; exit 1; }
open 1110 || { cat $root/dovecot.log; exit 1; }
