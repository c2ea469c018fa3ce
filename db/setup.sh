#!/bin/bash
# Sets up a clean local state for the six programs.
#
# Usage: db/setup.sh <appdata-folder>
#   TELLATRA_LENGUAJE   language written to serv_com.lenguaje (default "Español";
#                       "English" switches the programs to English)
#   TELLATRA_JUSTPHONE  serv_com.justphone, True or False (default False)
#
# It
#  - creates the MariaDB account the programs use: tellatra / tellatra on 127.0.0.1 and
#    localhost, with all privileges (the programs create the hst_* schemas themselves);
#  - drops and recreates the databases tellatra and errors_log from db/tellatra.sql and
#    db/errors_log.sql, and drops any leftover hst_* schema;
#  - writes <appdata>/tellatra/server.dll (serv_com pointing at 127.0.0.1:3306) and
#    <appdata>/tellatra/receiber.dll (puerto and puerto_ip, everything off/empty) as SQLite
#    files, and copies server.dll beside 001's exe (001_controltellatra/src/bin/Debug/net48/);
#  - writes blank placeholder images modem_on.png and modem_off.png into <appdata>/tellatra.
# MariaDB must be running; the script talks to it as root through the unix socket
# (`mariadb`, as on Debian). Each run gives the same clean state.
set -euo pipefail

if [ $# -ne 1 ] || [ -z "$1" ]; then
    echo "usage: $0 <appdata-folder>" >&2
    exit 2
fi

DB_DIR="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
REPO_DIR="$(dirname "$DB_DIR")"
APPDATA_DIR="$1"
TELLATRA_DIR="$APPDATA_DIR/tellatra"
EXE_DIR="$REPO_DIR/001_controltellatra/src/bin/Debug/net48"

LENGUAJE="${TELLATRA_LENGUAJE:-Español}"
case "${TELLATRA_JUSTPHONE:-False}" in
    True|true|TRUE|1|yes) JUSTPHONE=1 ;;
    False|false|FALSE|0|no|"") JUSTPHONE=0 ;;
    *) echo "TELLATRA_JUSTPHONE must be True or False" >&2; exit 2 ;;
esac

# SQL text literal: single quotes doubled.
sql_text() { printf "'%s'" "${1//\'/\'\'}"; }

# --- MariaDB: account, databases, leftover history schemas -----------------------------------
HST_SCHEMAS="$(mariadb -N -B -e "SELECT schema_name FROM information_schema.schemata WHERE schema_name LIKE 'hst\\_%'")"
{
    echo "CREATE USER IF NOT EXISTS 'tellatra'@'127.0.0.1' IDENTIFIED BY 'tellatra';"
    echo "CREATE USER IF NOT EXISTS 'tellatra'@'localhost' IDENTIFIED BY 'tellatra';"
    echo "ALTER USER 'tellatra'@'127.0.0.1' IDENTIFIED BY 'tellatra';"
    echo "ALTER USER 'tellatra'@'localhost' IDENTIFIED BY 'tellatra';"
    echo "GRANT ALL PRIVILEGES ON *.* TO 'tellatra'@'127.0.0.1' WITH GRANT OPTION;"
    echo "GRANT ALL PRIVILEGES ON *.* TO 'tellatra'@'localhost' WITH GRANT OPTION;"
    for s in $HST_SCHEMAS; do
        echo "DROP DATABASE IF EXISTS \`$s\`;"
    done
    echo "DROP DATABASE IF EXISTS tellatra;"
    echo "DROP DATABASE IF EXISTS errors_log;"
    cat "$DB_DIR/tellatra.sql"
    echo
    cat "$DB_DIR/errors_log.sql"
} | mariadb

# --- SQLite files (the Jet files server.dll and receiber.dll) --------------------------------
mkdir -p "$TELLATRA_DIR"

tmp="$TELLATRA_DIR/.server.dll.$$"
rm -f "$tmp"
{
    cat "$DB_DIR/server.sql"
    echo "INSERT INTO serv_com (campo_srv, campo_port, campo_usr, campo_psw, lenguaje, justphone)"
    echo "  VALUES ('127.0.0.1', 3306, 'tellatra', 'tellatra', $(sql_text "$LENGUAJE"), $JUSTPHONE);"
} | sqlite3 -bail "$tmp"
mv -f "$tmp" "$TELLATRA_DIR/server.dll"

tmp="$TELLATRA_DIR/.receiber.dll.$$"
rm -f "$tmp"
{
    cat "$DB_DIR/receiber.sql"
    # One row each: flags 0 (False), ports NULL, so nothing listens or opens.
    puerto_cols="$(sed -n '/CREATE TABLE puerto (/,/^);/p' "$DB_DIR/receiber.sql" | sed -n 's/^  \([A-Za-z_0-9]*\) BOOLEAN.*/\1/p')"
    echo "INSERT INTO puerto ($(echo $puerto_cols | tr ' ' ',')) VALUES ($(echo $puerto_cols | sed 's/[^ ][^ ]*/0/g' | tr ' ' ','));"
    echo "INSERT INTO puerto_ip (sia_ip3, zeus_ena, puerto_sia_ixdalin_1, puerto_sia_ixdalin_2) VALUES (0, 0, 0, 0);"
} | sqlite3 -bail "$tmp"
mv -f "$tmp" "$TELLATRA_DIR/receiber.dll"

# 001 reads server.dll beside its exe (AppDomain BaseDirectory).
mkdir -p "$EXE_DIR"
cp -f "$TELLATRA_DIR/server.dll" "$EXE_DIR/server.dll"

# --- placeholder images (002 loads them into its status picture) -----------------------------
# A blank white 16x16 PNG.
PNG_B64='iVBORw0KGgoAAAANSUhEUgAAABAAAAAQCAIAAACQkWg2AAAAFElEQVR42mP4TyJgGNUwqmH4agAAr639H23ooMoAAAAASUVORK5CYII='
echo "$PNG_B64" | base64 -d > "$TELLATRA_DIR/modem_on.png"
echo "$PNG_B64" | base64 -d > "$TELLATRA_DIR/modem_off.png"

echo "tellatra setup done: $TELLATRA_DIR (lenguaje $LENGUAJE, justphone $JUSTPHONE)"

# --- mysqldump.exe beside 001's exe (control.backup runs it as root with a placeholder password):
# a shell script that runs Debian's mysqldump on the local MariaDB as tellatra, paths turned to Unix.
cat > "$EXE_DIR/mysqldump.exe" <<'SH'
#!/bin/sh
for a do
    shift
    case "$a" in --host=*|--user=*|--password=*) ;; *) set -- "$@" "$(printf '%s' "$a" | tr '\\' '/')" ;; esac
done
exec mysqldump --host=127.0.0.1 --user=tellatra --password=tellatra "$@"
SH
chmod +x "$EXE_DIR/mysqldump.exe"
