#!/usr/bin/env bash
# STAND-IN servers for GestGare Live on this machine: PostgreSQL in place of the Jet files,
# MariaDB in place of the live MySQL servers and the local EP0001, pyftpdlib in place of the FTP
# server (over TLS). Writes the /etc/hosts lines for the code's host names and loads empty schemas.
# Run as root; it can be run again (databases are made anew).
set -eu
qui=$(cd "$(dirname "$0")/.." && pwd)
dati=${GGLIVE_DATI:-/var/tmp/gglive}
pgbin=$(ls -d /usr/lib/postgresql/*/bin | tail -1)
codice=$(sed -n 5p "$qui/src/setup.txt" | tr -d '\r')
mkdir -p "$dati/ftp/liveresults/odt" "$dati/run"
chmod 1777 "$dati/run"
chmod 777 "$dati/ftp" "$dati/ftp/liveresults" "$dati/ftp/liveresults/odt"

for nome in db.example live.results.example dbserver.example server.example dbhost.example results-db.example \
    db.server.example db-server.example live.gestgare.example; do
  grep -q " $nome\$" /etc/hosts || echo "127.0.0.1 $nome" >> /etc/hosts
done

# PostgreSQL: one database per Jet file.
if ! runuser -u postgres -- "$pgbin/pg_ctl" -D "$dati/pg" status >/dev/null 2>&1; then
  pg_ctlcluster --force "$(basename "$(dirname "$pgbin")")" main stop >/dev/null 2>&1 || true
  if [ ! -d "$dati/pg" ]; then
    install -d -o postgres "$dati/pg"
    runuser -u postgres -- "$pgbin/initdb" -D "$dati/pg" -A trust -U postgres >/dev/null
  fi
  runuser -u postgres -- "$pgbin/pg_ctl" -D "$dati/pg" -l "$dati/pg/avvio.log" -w \
    -o "-c listen_addresses=localhost -k $dati/run" start >/dev/null
fi
export PGOPTIONS="-c client_min_messages=warning"
psql="psql -h localhost -U postgres -q -v ON_ERROR_STOP=1"
for db in gestgare ep0001 ep0001c elfipa; do
  $psql -d postgres -c "drop database if exists $db with (force)" -c "create database $db"
done
$psql -d gestgare -f "$qui/stubs/jet.sql" >/dev/null
for db in ep0001 ep0001c elfipa; do $psql -d $db -f "$qui/src/schema/ep0001.sql"; done

# MariaDB: the live server, the settings server and the local EP0001 in one.
if ! mariadb-admin --socket="$dati/run/mysqld.sock" ping >/dev/null 2>&1; then
  pkill -x mariadbd 2>/dev/null && sleep 2 || true
  if [ ! -d "$dati/mysql" ]; then
    mariadb-install-db --user=mysql --datadir="$dati/mysql" --lower-case-table-names=1 >/dev/null
    openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=live.results.example \
      -keyout "$dati/mysql/chiave.pem" -out "$dati/mysql/certificato.pem" 2>/dev/null
    chown mysql:mysql "$dati/mysql/"*.pem
  fi
  mariadbd --user=mysql --datadir="$dati/mysql" --socket="$dati/run/mysqld.sock" --pid-file="$dati/run/mysqld.pid" \
    --port=3306 --bind-address=127.0.0.1 --skip-grant-tables --lower-case-table-names=1 \
    --old-mode=NO_NULL_COLLATION_IDS --local-infile=1 \
    --ssl-cert="$dati/mysql/certificato.pem" --ssl-key="$dati/mysql/chiave.pem" >"$dati/mariadb.log" 2>&1 &
  for i in $(seq 30); do mariadb-admin --socket="$dati/run/mysqld.sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql="mariadb --socket=$dati/run/mysqld.sock"
for db in "$codice" impostazioni ep0001; do $mysql -e "drop database if exists $db; create database $db"; done
$mysql "$codice" < "$qui/src/schema/live.sql"
$mysql impostazioni < "$qui/src/schema/impostazioni.sql"
$mysql ep0001 < "$qui/src/schema/ep0001.sql"

# FTP over TLS for the shooting-order PDFs, with the account of setup.txt (lines 11 and 12). Its
# certificate is trusted system-wide, and by Mono through ca-certificates-mono.
if [ ! -f "$dati/ftp.crt" ]; then
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=live.gestgare.example \
    -addext subjectAltName=DNS:live.gestgare.example -keyout "$dati/ftp.key" -out "$dati/ftp.crt" 2>/dev/null
fi
cmp -s "$dati/ftp.crt" /usr/local/share/ca-certificates/gglive-ftp.crt || {
  cp "$dati/ftp.crt" /usr/local/share/ca-certificates/gglive-ftp.crt; update-ca-certificates >/dev/null 2>&1; }
cat > "$dati/ftps.py" <<'FINE'
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import TLS_FTPHandler
from pyftpdlib.servers import FTPServer
utente, parola, cartella, certificato, chiave = sys.argv[1:6]
TLS_FTPHandler.authorizer = DummyAuthorizer()
TLS_FTPHandler.authorizer.add_user(utente, parola, cartella, perm="elradfmwMT")
TLS_FTPHandler.certfile, TLS_FTPHandler.keyfile = certificato, chiave
TLS_FTPHandler.tls_control_required = TLS_FTPHandler.tls_data_required = True
FTPServer(("127.0.0.1", 21), TLS_FTPHandler).serve_forever()
FINE
if ! pgrep -f "ftps.py" >/dev/null; then
  (cd "$dati" && nohup /usr/bin/python3 "$dati/ftps.py" "$(sed -n 11p "$qui/src/setup.txt" | tr -d '\r')" \
    "$(sed -n 12p "$qui/src/setup.txt" | tr -d '\r')" "$dati/ftp" "$dati/ftp.crt" "$dati/ftp.key" >"$dati/ftp.log" 2>&1 &)
fi
echo "stand-ins running: PostgreSQL (Jet), MariaDB (live, impostazioni, EP0001), FTP in $dati/ftp"
