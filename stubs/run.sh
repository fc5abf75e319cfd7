#!/usr/bin/env bash
# Starts what the program and its tests need on this machine, then runs the command given with Microsoft's host names
# pointing at the stand-ins (stubs/hosts as /etc/hosts in a private mount namespace; the machine's file is untouched):
# PostgreSQL and the SQL Server stand-in over it (Parkingestion and saga), MariaDB with MisParkings' databases,
# the sign-in (443) and SMTP (587) stand-ins over the mail store $MAIL_STORE, and the receipt printer as COM2 in the
# working folders of the program (the repository) and of the test host. Runs as root.
set -euo pipefail
cd "$(dirname "$0")/.."
export STUBS_RUN=${STUBS_RUN:-/tmp/comprobarreservas-run}
export MAIL_STORE=${MAIL_STORE:-$STUBS_RUN/mail}
mkdir -p "$STUBS_RUN" "$MAIL_STORE"
abierto() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
esperar() { for _ in $(seq 150); do abierto "$1" && return; sleep 0.2; done; echo "nothing listens on $1" >&2; exit 1; }

abierto 5432 || LC_ALL=C pg_ctlcluster 15 main start
LC_ALL=C su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\""
abierto 3306 || service mariadb start >/dev/null
mysql -e "SELECT 1 FROM parkapp.bookings LIMIT 0" 2>/dev/null ||
  { mysql_tzinfo_to_sql /usr/share/zoneinfo 2>/dev/null | mysql mysql; mysql < stubs/misparkings.sql; }

bash stubs/certs.sh >/dev/null
for s in SqlServer SignIn Smtp; do dotnet build -nologo -v q stubs/$s -o "$STUBS_RUN/$s" >/dev/null; done
for b in Parkingestion:sql/Parkingestion.sql saga:stubs/saga.sql; do
  db=${b%%:*}
  LC_ALL=C su postgres -c "psql -lqt" | cut -d'|' -f1 | grep -qw "${db,,}" || dotnet "$STUBS_RUN/SqlServer/SqlServer.dll" --load "$db" "${b#*:}"
done
for s in SqlServer:1433 SignIn:443 Smtp:587; do
  abierto "${s#*:}" || { setsid dotnet "$STUBS_RUN/${s%:*}/${s%:*}.dll" </dev/null >"$STUBS_RUN/${s%:*}.log" 2>&1 & }
done
for p in 1433 443 587; do esperar $p; done
bash stubs/printer.sh "$PWD" "$PWD/tests/bin/Debug/net48"

exec unshare -m sh -c 'mount --bind "$0" /etc/hosts && exec "$@"' "$PWD/stubs/hosts" "$@"
