#!/bin/bash
# Starts the services the program needs (idempotent): MariaDB on 127.0.0.1:3307
# (stubs/db/*.sql loaded when the database dbo is missing), SMTP (aiosmtpd, Maildir /tmp/jk_poczta) on 2525, the Asseco BS stand-in on 8089.
# Argument --od-nowa: drop the databases dbo and cdn and load stubs/db again; forget what the Asseco BS stand-in accepted.
set -e
KAT="$(cd "$(dirname "$0")" && pwd)"
DANE=/var/tmp/jk_mariadb
GNIAZDO=$DANE/mysqld.sock
nasluchuje() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
klient() { mariadb --protocol=socket -S "$GNIAZDO" -uroot "$@"; }

if ! klient -e 'select 1' >/dev/null 2>&1; then
  if [ ! -d "$DANE/mysql" ]; then
    mkdir -p "$DANE"
    mariadb-install-db --user=root --datadir="$DANE" --auth-root-authentication-method=socket >/tmp/jk_mariadb_init.log 2>&1
  fi
  setsid nohup mariadbd --no-defaults --user=root --datadir="$DANE" --socket="$GNIAZDO" --pid-file="$DANE/mysqld.pid" \
    --port=3307 --bind-address=127.0.0.1 --lower-case-table-names=1 \
    --sql-mode=NO_BACKSLASH_ESCAPES,STRICT_TRANS_TABLES,ERROR_FOR_DIVISION_BY_ZERO,NO_ENGINE_SUBSTITUTION \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_unicode_ci --skip-log-bin --skip-name-resolve \
    --log-error=/tmp/jk_mariadb.log </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do klient -e 'select 1' >/dev/null 2>&1 && break; sleep 1; done
  klient -e 'select 1' >/dev/null || { echo "MariaDB nie wystartowała, zob. /tmp/jk_mariadb.log" >&2; exit 1; }
fi
if [ "$1" = "--od-nowa" ]; then
  klient -e 'drop database if exists dbo; drop database if exists cdn;'
  rm -f /tmp/jk_assecobs/*
fi
if ! klient -e 'use dbo' 2>/dev/null; then
  for f in "$KAT"/db/*.sql; do klient --default-character-set=utf8mb4 < "$f" || { echo "Błąd w $f" >&2; exit 1; }; done
fi

if ! nasluchuje 2525; then
  setsid nohup /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox /tmp/jk_poczta \
    </dev/null >/tmp/jk_smtp.log 2>&1 &
fi

EXE="$KAT/AssecoBS/bin/Debug/net48/AssecoBS.exe"
if [ -f "$EXE" ] && ! nasluchuje 8089; then
  setsid nohup mono "$EXE" </dev/null >/tmp/jk_assecobs.log 2>&1 &
fi
for i in $(seq 20); do nasluchuje 2525 && { [ ! -f "$EXE" ] || nasluchuje 8089; } && break; sleep 0.5; done
exit 0
