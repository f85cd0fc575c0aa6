#!/usr/bin/env bash
# Stands in for Optima's SQL Server: starts the local PostgreSQL cluster when it is not running
# and (re)creates and loads the configuration database (cdn_knf_konfiguracja) and the company
# database (cdn_firma_demo). Installs nothing; safe to run again and again.
# Connection: PGHOST, PGPORT, PGUSER, PGPASSWORD (default localhost, 5432, postgres, postgres).
set -euo pipefail

katalog="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"

# One run at a time: a second one waits for the first (the lock is this script itself).
# The server started below must not inherit the lock (9<&-), or the next run waits for ever.
exec 9<"$katalog/baza.sh"
flock 9

export PGHOST="${PGHOST:-localhost}"
export PGPORT="${PGPORT:-5432}"
export PGUSER="${PGUSER:-postgres}"
export PGPASSWORD="${PGPASSWORD:-postgres}"

blad() {
    echo "baza.sh: $*" >&2
    exit 1
}

polaczenie_dziala() {
    psql -X -q -d postgres -tAc 'SELECT 1' >/dev/null 2>&1
}

# As the operating system's postgres user (peer authentication on the local socket).
jako_postgres() {
    if [ "$(id -u)" = 0 ]; then
        (cd / && runuser -u postgres -- "$@")
    else
        "$@"
    fi
}

command -v psql >/dev/null || blad "psql not found: install the postgresql package"

if ! polaczenie_dziala; then
    command -v pg_lsclusters >/dev/null || blad "no server answers on $PGHOST:$PGPORT and pg_lsclusters is missing"

    # The cluster on PGPORT, else the first one listed: version, name, port, status.
    klastry="$(pg_lsclusters --no-header)"
    klaster="$(awk -v p="$PGPORT" '$3 == p && !z { print; z = 1 }' <<<"$klastry")"
    [ -n "$klaster" ] || klaster="$(awk 'NR == 1' <<<"$klastry")"
    [ -n "$klaster" ] || blad "no PostgreSQL cluster found (pg_lsclusters lists none)"
    read -r wersja nazwa port status _ <<<"$klaster"
    [ "$port" = "$PGPORT" ] || blad "cluster $wersja/$nazwa listens on $port, not on PGPORT=$PGPORT"

    if [ "$status" != online ]; then
        pg_ctlcluster "$wersja" "$nazwa" start 9<&- || blad "could not start cluster $wersja/$nazwa"
    fi

    for _ in $(seq 1 30); do
        pg_isready -q -p "$port" && break
        sleep 1
    done
    pg_isready -q -p "$port" || blad "cluster $wersja/$nazwa does not answer"

    # The contract's password for the database user, set over the local socket.
    if [ "$PGUSER" = postgres ]; then
        jako_postgres env -u PGHOST -u PGUSER -u PGPASSWORD psql -X -q -p "$port" -d postgres \
            -c "ALTER USER postgres PASSWORD '${PGPASSWORD//\'/\'\'}'" >/dev/null \
            || blad "could not set the password of user postgres"
    fi

    polaczenie_dziala || blad "cannot connect to $PGHOST:$PGPORT as $PGUSER (TCP, password)"
fi

# (Re)create both databases in UTF-8 and load them.
for baza in cdn_knf_konfiguracja cdn_firma_demo; do
    psql -X -q -v ON_ERROR_STOP=1 -d postgres -c "SET client_min_messages = warning" \
        -c "DROP DATABASE IF EXISTS $baza WITH (FORCE)" \
        -c "CREATE DATABASE $baza ENCODING 'UTF8' LC_COLLATE 'C.UTF-8' LC_CTYPE 'C.UTF-8' TEMPLATE template0" \
        || blad "could not create database $baza"
done

psql -X -q -v ON_ERROR_STOP=1 -d cdn_knf_konfiguracja -f "$katalog/konfiguracja.sql" >/dev/null \
    || blad "could not load cdn_knf_konfiguracja"
psql -X -q -v ON_ERROR_STOP=1 -d cdn_firma_demo -f "$katalog/firma.sql" >/dev/null \
    || blad "could not load cdn_firma_demo"

echo "baza.sh: cdn_knf_konfiguracja and cdn_firma_demo loaded on $PGHOST:$PGPORT"
