#!/usr/bin/env bash
# Installs what the program and its tests need from Debian's packages, builds everything and
# starts the local stand-ins. Safe to run again: what is already there is left as it is.
set -eu
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
packages="mono-complete ca-certificates-mono libgdiplus xvfb xauth openbox postgresql postfix libnss-myhostname openssl"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q && apt-get install -y -q $packages
fi
dotnet build InvoiceMail.slnx -v q -nologo

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
# The internet that CheckForInternetConnection asks for, reached through http_proxy.
if ! listening 8080; then
  setsid nohup mono stubs/HttpOk/bin/Debug/net48/HttpOk.exe 8080 >/tmp/invoicemail-httpok.log 2>&1 &
  for _ in $(seq 50); do listening 8080 && break; sleep 0.2; done
fi

# PostgreSQL behind the SQL Server stand-in: a login role, the program's database (seeded for a
# local run) and one for the tests, each with src/Schema.sql and the text + text operator.
read -r pgversion pgcluster pgport < <(pg_lsclusters -h | awk '{print $1, $2, $3; exit}')
pg_ctlcluster "$pgversion" "$pgcluster" start >/dev/null 2>&1 || true
pgsql() { su postgres -c "psql -p $pgport -qtAc \"$1\""; }
if [ -z "$(pgsql "select 1 from pg_roles where rolname = 'invoicemail'")" ]; then
  pgsql "create role invoicemail login password 'invoicemail'"
fi
for db in invoicemail invoicemail_test; do
  if [ -z "$(pgsql "select 1 from pg_database where datname = '$db'")" ]; then
    pgsql "create database $db owner invoicemail"
    PGPASSWORD=invoicemail psql -q -h 127.0.0.1 -p "$pgport" -U invoicemail -d "$db" -v ON_ERROR_STOP=1 \
      -c "create operator + (leftarg = text, rightarg = text, function = textcat)" -f src/Schema.sql
    if [ "$db" = invoicemail ]; then
      PGPASSWORD=invoicemail psql -q -h 127.0.0.1 -p "$pgport" -U invoicemail -d "$db" -v ON_ERROR_STOP=1 -f tools/seed.sql
    fi
  fi
done
# The SQL Server stand-in.
if ! listening 1433; then
  setsid nohup mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 127.0.0.1 "$pgport" >/tmp/invoicemail-sqlserver.log 2>&1 &
  for _ in $(seq 50); do listening 1433 && break; sleep 0.2; done
fi

# The mail server: postfix on loopback, STARTTLS on 25 and 587 with a certificate from a local CA
# that Mono trusts, TLS 1.0 allowed (all Mono's SmtpClient offers), every recipient delivered to
# /root/Maildir. libnss-myhostname makes gmail.localhost this machine.
tls=/var/lib/invoicemail-tls
if [ ! -f $tls/server.crt ]; then
  mkdir -p $tls
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=InvoiceMail local CA" -keyout $tls/ca.key -out $tls/ca.crt 2>/dev/null
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout $tls/server.key -out $tls/server.csr 2>/dev/null
  printf 'subjectAltName=DNS:localhost,DNS:gmail.localhost,IP:127.0.0.1\n' > $tls/san.ext
  openssl x509 -req -in $tls/server.csr -CA $tls/ca.crt -CAkey $tls/ca.key -CAcreateserial -days 3650 -extfile $tls/san.ext -out $tls/server.crt 2>/dev/null
  cert-sync $tls/ca.crt >/dev/null
fi
echo '/.*/ root@localhost' > /etc/postfix/invoicemail_virtual
postconf -e inet_interfaces=loopback-only mydestination=localhost home_mailbox=Maildir/ \
  virtual_alias_maps=regexp:/etc/postfix/invoicemail_virtual \
  smtpd_tls_cert_file=$tls/server.crt smtpd_tls_key_file=$tls/server.key smtpd_tls_security_level=may \
  smtpd_tls_protocols='>=TLSv1' smtpd_tls_mandatory_protocols='>=TLSv1' tls_medium_cipherlist='DEFAULT:@SECLEVEL=0'
postconf -M submission/inet="submission inet n - y - - smtpd"
postfix status >/dev/null 2>&1 && postfix reload >/dev/null 2>&1 || postfix start >/dev/null 2>&1
