#!/bin/bash
# Starts NetServer here: builds it, starts the stand-in servers, points its settings at them
# (127.0.0.1) and runs it under Mono, through Xvfb when there is no display.
# Its folders (c:/bratator/netserver/...) are made under src/bin/Debug/net48.
cd "$(dirname "$0")/.." || exit 1
bash stubs/avvia_server.sh || exit 1
dotnet build src -nologo -v q -clp:ErrorsOnly || exit 1
cd src/bin/Debug/net48 || exit 1
imposta() { sed -i "/<setting name=\"$1\"/{n;s#<value>.*</value>\|<value />#<value>$2</value>#}" NetServer.exe.config; }
imposta USER_FTP netserver
imposta PASSWORD_FTP ftp_segreta
imposta RAGIONE_SOCIALE Ditta
imposta NOME_PC PC01
imposta NUMERO_HARD_DISK HD123
imposta SERVER_FTP ftp://127.0.0.1:2121/fileserver/files_server_out/
imposta USER_MAIL netserver@localhost
imposta PASSWORD_MAIL mail_segreta
imposta SERVER_SMTP localhost
imposta SERVER_POP3 127.0.0.1
imposta PORTA_POP3 1110
imposta SERVER_REST http://127.0.0.1:8085/FatturazioneXmlUser.svc/rest/
if [ -n "$DISPLAY" ]; then exec mono NetServer.exe; else exec xvfb-run -a -s "-screen 0 1024x768x24" mono NetServer.exe; fi
