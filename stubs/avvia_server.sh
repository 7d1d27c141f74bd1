#!/bin/bash
# Starts the local stand-ins of NetServer's hosts on 127.0.0.1 (see README). Data under $NETSERVER_STUBS.
# FTP: Debian's pyftpdlib, port 2121, its root holds fileserver/files_server_out/.
DATI=${NETSERVER_STUBS:-/tmp/netserver-stubs}
QUI="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$DATI/ftp/fileserver/files_server_out" "$DATI/log"
cd "$DATI" || exit 1   # the servers keep this as their working folder, not the checkout

aspetta_porta() {
    for _ in $(seq 1 50); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.2; done
    echo "port $1 did not open"; return 1
}

if ! (echo > /dev/tcp/127.0.0.1/2121) 2>/dev/null; then
    nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d "$DATI/ftp" -u netserver -P ftp_segreta \
        < /dev/null > "$DATI/log/ftp.log" 2>&1 &
fi
aspetta_porta 2121

# SMTP: stubs/smtp_server.py (aiosmtpd), port 587, STARTTLS with a self-signed certificate for
# 127.0.0.1 that the system and Mono trust; mail goes into $DATI/mail/Maildir.
CERT=/usr/local/share/ca-certificates/netserver-stub.crt
if [ ! -f "$CERT" ] || [ ! -f "$DATI/tls/chiave.pem" ]; then
    mkdir -p "$DATI/tls"
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=127.0.0.1" \
        -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" -keyout "$DATI/tls/chiave.pem" \
        -out "$DATI/tls/certificato.pem" > /dev/null 2>&1 || exit 1
    cp "$DATI/tls/certificato.pem" "$CERT"
    update-ca-certificates > /dev/null 2>&1
    cert-sync /etc/ssl/certs/ca-certificates.crt > /dev/null 2>&1
fi
mkdir -p "$DATI/mail/Maildir/new" "$DATI/mail/Maildir/cur" "$DATI/mail/Maildir/tmp"
chmod 777 "$DATI/mail" "$DATI/mail/Maildir" "$DATI/mail/Maildir/new" "$DATI/mail/Maildir/cur" "$DATI/mail/Maildir/tmp"
if ! (echo > /dev/tcp/127.0.0.1/587) 2>/dev/null; then
    nohup /usr/bin/python3 "$QUI/smtp_server.py" "$DATI/tls/certificato.pem" "$DATI/tls/chiave.pem" \
        netserver@localhost mail_segreta "$DATI/mail/Maildir" < /dev/null > "$DATI/log/smtp.log" 2>&1 &
fi
aspetta_porta 587

# POP3: Debian's dovecot-pop3d, port 1110, the same user, reading the Maildir above as nobody.
if ! (echo > /dev/tcp/127.0.0.1/1110) 2>/dev/null; then
    mkdir -p "$DATI/dovecot/run"
    echo "netserver@localhost:{PLAIN}mail_segreta" > "$DATI/dovecot/utenti"
    cat > "$DATI/dovecot/dovecot.conf" <<FINE
protocols = pop3
listen = 127.0.0.1
base_dir = $DATI/dovecot/run
state_dir = $DATI/dovecot/run
log_path = $DATI/log/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
mail_location = maildir:$DATI/mail/Maildir
pop3_uidl_format = %08Xu%08Xv
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $DATI/dovecot/utenti
}
userdb {
  driver = static
  args = uid=nobody gid=nogroup home=$DATI/mail
}
service pop3-login {
  inet_listener pop3 {
    address = 127.0.0.1
    port = 1110
  }
}
service imap-login {
  inet_listener imap {
    port = 0
  }
}
FINE
    dovecot -c "$DATI/dovecot/dovecot.conf" < /dev/null > "$DATI/log/dovecot-avvio.log" 2>&1 || exit 1
fi
aspetta_porta 1110

# REST service of the e-invoices: stubs/RestFE (VB, HttpListener), port 8085.
if ! (echo > /dev/tcp/127.0.0.1/8085) 2>/dev/null; then
    dotnet build "$QUI/RestFE" -nologo -v q -clp:ErrorsOnly > "$DATI/log/rest-build.log" 2>&1 || { cat "$DATI/log/rest-build.log"; exit 1; }
    nohup mono "$QUI/RestFE/bin/Debug/net48/RestFE.exe" http://127.0.0.1:8085/FatturazioneXmlUser.svc/rest/ \
        netserver@localhost mail_segreta "$DATI/rest" < /dev/null > "$DATI/log/rest.log" 2>&1 &
fi
aspetta_porta 8085
