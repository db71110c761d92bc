#!/usr/bin/env bash
# Starts the servers the service talks to in runs and tests, all on 127.0.0.1 (a test setup, not part
# of the service): Debian's dovecot (IMAP 10143, IMAPS 10993, POP3 10110, POP3S 10995, LMTP 10024),
# Debian's Postfix (plain 10025, STARTTLS 10587, SSL 10465; AUTH with the test users through dovecot)
# delivering into dovecot, and the Graph and sign-in stand-in on 443 for graph.microsoft.com and login.microsoftonline.com.
# Keys are made here at each start: a test CA that Mono trusts signs the SMTP and stand-in certificate;
# the dovecot SSL ports use a self-signed certificate that nobody trusts (AcceptSelfSigned matters there).
# Test users (password "secret"): alice@test.local, shared@test.local, sender@test.local, and
# "alice@test.local\shared@test.local", alice's login to the shared mailbox.
set -e
here=$(cd "$(dirname "$0")" && pwd)
RUN=${STUB_RUN:-/tmp/emailservice-stubs}
# Stop what the previous run started: its dovecot, and the postfix master and stand-in whose pids it kept
[ -f "$RUN/dovecot.conf" ] && { dovecot -c "$RUN/dovecot.conf" stop >/dev/null 2>&1 || true; }
for f in "$RUN"/*.pid; do
  [ -f "$f" ] && grep -qaF "$RUN" "/proc/$(cat "$f")/cmdline" 2>/dev/null && kill "$(cat "$f")" || true
done
sleep 1
rm -rf "$RUN" && mkdir -p "$RUN/mail" "$RUN/graph"
cd "$RUN"

# Certificates
openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=eMailService test CA $(date +%s%N)" -keyout ca.key -out ca.pem 2>/dev/null
openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout server.key -out server.csr 2>/dev/null
printf 'subjectAltName=DNS:localhost,DNS:graph.microsoft.com,DNS:login.microsoftonline.com,IP:127.0.0.1\n' > san.ext
openssl x509 -req -in server.csr -CA ca.pem -CAkey ca.key -CAcreateserial -days 30 -extfile san.ext -out server.pem 2>/dev/null
openssl pkcs12 -export -in server.pem -inkey server.key -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out server.pfx
openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=localhost" -keyout selfsigned.key -out selfsigned.pem 2>/dev/null
cert-sync --quiet --user ca.pem >/dev/null
chmod 600 ./*.key

# Dovecot
for u in alice sender shared; do
  echo "$u@test.local:{PLAIN}secret:8:8::$RUN/mail/$u" >> users
done
# dovecot looks the name up with its backslash escaped
echo "alice@test.local\\\\shared@test.local:{PLAIN}secret:8:8::$RUN/mail/shared" >> users
chown -R mail:mail "$RUN/mail"
sed "s|@RUN@|$RUN|g" "$here/dovecot.conf" > dovecot.conf
dovecot -c "$RUN/dovecot.conf" </dev/null >/dev/null 2>&1

# Postfix
mkdir -p postfix postfix-queue postfix-data && chown postfix postfix-data
sed "s|@RUN@|$RUN|g" "$here/postfix-main.cf" > postfix/main.cf
cp "$here/postfix-master.cf" postfix/master.cf
postfix -c "$RUN/postfix" check >/dev/null 2>&1 || true
nohup setsid /usr/lib/postfix/sbin/master -d -c "$RUN/postfix" </dev/null >postfix.log 2>&1 &
echo $! > postfix.pid

# Graph and sign-in stand-in
grep -q "graph.microsoft.com" /etc/hosts || echo "127.0.0.1 login.microsoftonline.com graph.microsoft.com" >> /etc/hosts
dotnet build -nologo -v q "$here/GraphServer/GraphServer.vbproj" -o "$RUN/bin" >/dev/null
nohup setsid mono "$RUN/bin/GraphServer.exe" "$RUN/server.pfx" "$RUN/graph" client-id graph-secret </dev/null > graph.log 2>&1 &
echo $! > graph.pid
for i in $(seq 50); do
  if (exec 3<>/dev/tcp/127.0.0.1/443) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/10025) 2>/dev/null && (exec 3<>/dev/tcp/127.0.0.1/10143) 2>/dev/null; then
    echo "servers are up in $RUN"; exit 0
  fi
  sleep 0.2
done
echo "servers did not start, see $RUN" >&2; exit 1
