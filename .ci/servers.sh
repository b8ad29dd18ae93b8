#!/usr/bin/env bash
# Starts on 127.0.0.1 the servers the tests use, unless they already answer:
# PostgreSQL + PostGIS (port 5433, database kportal with kglobal_schema.sql), an FTP server (pyftpdlib, port 2121,
# account K-TEST / pass), the WMS stand-in (stubs/WmsServer, port 8090), the OS features stand-in (stubs/OSFeatures,
# port 8091, its areas in /tmp/os_features_areas.geojson, which the tests write) and an SMTP sink (aiosmtpd, port 587,
# the console's mail port; its mails kept in the Maildir $TMPDIR/selnoNia-mail), with the console's mail host
# mail.tracking.example resolving to 127.0.0.1 (an /etc/hosts line, where it may be written). The sink takes mail only
# after STARTTLS, with a self-signed certificate for mail.tracking.example made here and added to Mono's machine store
# as a root (cert-sync, with the system's roots; the subject names the run's folder, so an earlier run's certificate,
# which cert-sync drops, is never the same file); as Mono's SmtpClient offers only TLS 1.0, the sink's OpenSSL is let
# take it. Prints the PIDs/dirs to stop them.
set -euo pipefail
cd "$(dirname "$0")/.."
up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
if ! up 5433; then
  PGDIR=$(mktemp -d /tmp/pg.XXXXXX); chown postgres "$PGDIR"
  PGBIN=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -1)
  su postgres -c "$PGBIN/initdb -D $PGDIR/data -A trust -U postgres" >/dev/null
  su postgres -c "$PGBIN/pg_ctl -D $PGDIR/data -o '-p 5433 -k $PGDIR -c listen_addresses=127.0.0.1' -l $PGDIR/log -w start" >/dev/null
  psql -h 127.0.0.1 -p 5433 -U postgres -qc "CREATE DATABASE kportal"
  psql -h 127.0.0.1 -p 5433 -U postgres -d kportal -q -v ON_ERROR_STOP=1 -f 002_pelrito/src/Resources/kglobal_schema.sql
  echo "su postgres -c '$PGBIN/pg_ctl -D $PGDIR/data -m fast stop' >/dev/null"
fi
if ! up 2121; then
  FTPROOT=$(mktemp -d /tmp/ftp.XXXXXX)
  /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -w -d "$FTPROOT" -u K-TEST -P pass >/dev/null 2>&1 &
  echo "kill $!"
fi
if ! up 8090; then
  /usr/bin/python3 stubs/WmsServer/wms_server.py 8090 >/dev/null 2>&1 &
  echo "kill $!"
fi
if ! up 8091; then
  /usr/bin/python3 stubs/OSFeatures/os_features.py 8091 /tmp/os_features_areas.geojson >/dev/null 2>&1 &
  echo "kill $!"
fi
grep -q " mail.tracking.example" /etc/hosts || { [ -w /etc/hosts ] && echo "127.0.0.1 mail.tracking.example" >> /etc/hosts; } || true
if ! up 587; then
  TLSDIR=$(mktemp -d /tmp/mailtls.XXXXXX)
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=mail.tracking.example/OU=${TLSDIR##*/}" \
    -addext "subjectAltName=DNS:mail.tracking.example" -keyout "$TLSDIR/key.pem" -out "$TLSDIR/cert.pem" 2>/dev/null
  cat /etc/ssl/certs/ca-certificates.crt "$TLSDIR/cert.pem" > "$TLSDIR/roots.pem"
  cert-sync --quiet "$TLSDIR/roots.pem" >/dev/null
  printf '%s\n' "openssl_conf = c" "[c]" "ssl_conf = s" "[s]" "system_default = d" "[d]" "MinProtocol = TLSv1" \
    "CipherString = DEFAULT@SECLEVEL=0" > "$TLSDIR/openssl.cnf"
  PYTHONPATH="$PWD/.ci" OPENSSL_CONF="$TLSDIR/openssl.cnf" /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:587 \
    --tlscert "$TLSDIR/cert.pem" --tlskey "$TLSDIR/key.pem" -c mail_sink.TlsMailbox "${TMPDIR:-/tmp}/selnoNia-mail" >/dev/null 2>&1 &
  echo "kill $!"
fi
sleep 1
