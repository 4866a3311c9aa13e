#!/bin/bash
# Starts the Gmail stand-in of stubs/ (account someone / secret, the sample inbox of
# stubs/inbox, the site naming version ${LATEST:-1.0}) and then the program, signed in to that
# account, with its POP3 server on port 110 and its SMTP server on port 25. Run build.sh first.
set -e
cd "$(dirname "$0")"
bash stubs/setup.sh
export LANG=en_US.ISO-8859-1
pkill -f GmailStandIn.exe || true
mono stubs/GmailStandIn/bin/Debug/net48/GmailStandIn.exe someone secret stubs/inbox "${LATEST:-1.0}" stubs/cert/standin.pfx stubs/sent &
STANDIN=$!
trap 'kill $STANDIN' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/80) 2>/dev/null; do sleep 0.2; done
cd src/bin/Debug/net48
sed -i 's/^Username=$/Username=someone/; s/^Password=$/Password=secret/' Settings.ini
mono POPGoestheGmail.exe
