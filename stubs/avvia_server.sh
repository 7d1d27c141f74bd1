#!/bin/bash
# Starts the local stand-ins of NetServer's hosts on 127.0.0.1 (see README). Data under $NETSERVER_STUBS.
# FTP: Debian's pyftpdlib, port 2121, its root holds fileserver/files_server_out/.
DATI=${NETSERVER_STUBS:-/tmp/netserver-stubs}
QUI="$(cd "$(dirname "$0")" && pwd)"
mkdir -p "$DATI/ftp/fileserver/files_server_out" "$DATI/log"

aspetta_porta() {
    for _ in $(seq 1 50); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.2; done
    echo "port $1 did not open"; return 1
}

if ! (echo > /dev/tcp/127.0.0.1/2121) 2>/dev/null; then
    nohup /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d "$DATI/ftp" -u netserver -P ftp_segreta \
        > "$DATI/log/ftp.log" 2>&1 &
fi
aspetta_porta 2121

# REST service of the e-invoices: stubs/RestFE (VB, HttpListener), port 8085.
if ! (echo > /dev/tcp/127.0.0.1/8085) 2>/dev/null; then
    dotnet build "$QUI/RestFE" -nologo -v q -clp:ErrorsOnly > "$DATI/log/rest-build.log" 2>&1 || { cat "$DATI/log/rest-build.log"; exit 1; }
    nohup mono "$QUI/RestFE/bin/Debug/net48/RestFE.exe" http://127.0.0.1:8085/FatturazioneXmlUser.svc/rest/ \
        netserver@localhost mail_segreta "$DATI/rest" > "$DATI/log/rest.log" 2>&1 &
fi
aspetta_porta 8085
