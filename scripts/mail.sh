#!/usr/bin/env bash
# Starts on 127.0.0.1 (re-runnable, returns once all accept connections): dovecot with its own config in /var/tmp/elrorix/mail,
# POP3 110 (STLS)/995 and IMAP 143 (STARTTLS)/993, self-signed cert (trusted, also by Mono), users support@elrorix.test:support, second@elrorix.test:second,
# Maildir /var/tmp/elrorix/mail/<user>/Maildir; and aiosmtpd SMTP on 2525 storing each mail in Maildir /var/tmp/elrorix/smtp/Maildir.
set -e
st=/var/tmp/elrorix/mail smtp=/var/tmp/elrorix/smtp
mkdir -p "$st/run" "$st/state" "$smtp"
# mail is stored as the Debian system user "mail" (uid 8; dovecot refuses root): files dropped in new/ must be readable by it
for u in support@elrorix.test second@elrorix.test; do mkdir -p "$st/$u/Maildir/"{cur,new,tmp}; chown -R mail:mail "$st/$u"; done
running() { grep -qs "$2" "/proc/$(cat "$1" 2>/dev/null)/cmdline"; }  # pid file, word in its command line

# dovecot
if ! running "$st/run/master.pid" "$st/dovecot.conf"; then
  [ -f "$st/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost/O=elrorix $(date +%s)" \
    -addext "subjectAltName=DNS:localhost,IP:127.0.0.1" -keyout "$st/key.pem" -out "$st/cert.pem" 2>/dev/null
  printf '%s\n' 'support@elrorix.test:{PLAIN}support' 'second@elrorix.test:{PLAIN}second' > "$st/users"
  chmod 644 "$st/users"
  cat > "$st/dovecot.conf" <<EOF
protocols = imap pop3
listen = 127.0.0.1
base_dir = $st/run
state_dir = $st/state
log_path = $st/dovecot.log
ssl = yes
ssl_cert = <$st/cert.pem
ssl_key = <$st/key.pem
disable_plaintext_auth = no
auth_mechanisms = plain login
first_valid_uid = 8
first_valid_gid = 8
mail_uid = mail
mail_gid = mail
mail_location = maildir:$st/%u/Maildir
mail_plugins = listescape
namespace inbox {
  inbox = yes
  separator = /
}
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $st/users
}
userdb {
  driver = static
  args = home=$st/%u
}
service imap-login {
  inet_listener imap {
    port = 143
  }
  inet_listener imaps {
    port = 993
    ssl = yes
  }
}
service pop3-login {
  inet_listener pop3 {
    port = 110
  }
  inet_listener pop3s {
    port = 995
    ssl = yes
  }
}
EOF
  dovecot -c "$st/dovecot.conf"
fi

# The certificate is trusted system-wide and in Mono's store, since the service accepts only certificates
# without policy errors; Mono matches its name only to a DNS name, so TLS settings use the host localhost.
# Each certificate has its own subject, so one left in Mono's store by an earlier run does not shadow it.
if ! cmp -s "$st/cert.pem" /usr/local/share/ca-certificates/elrorix-mail.crt; then
  cp "$st/cert.pem" /usr/local/share/ca-certificates/elrorix-mail.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync /etc/ssl/certs/ca-certificates.crt >/dev/null
fi

# SMTP (Debian's python3, not a python3 earlier in PATH)
if ! running "$smtp/aiosmtpd.pid" aiosmtpd; then
  nohup /usr/bin/python3 -m aiosmtpd -n -u -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$smtp/Maildir" \
    >"$smtp/aiosmtpd.log" 2>&1 &
  echo $! > "$smtp/aiosmtpd.pid"
fi

for port in 110 995 143 993 2525; do
  for i in $(seq 60); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.5; done
  (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null || { echo "mail.sh: port $port not up (see $st/dovecot.log, $smtp/aiosmtpd.log)" >&2; exit 1; }
done
