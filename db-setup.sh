#!/bin/bash
# Sets up PELSAZO's two databases on the local PostgreSQL 15 cluster (run as root; safe to
# run again): starts the cluster, creates the logins and the databases els4 (stand-in for the
# ELS system's database) and itt4 (the program's own), loads their SQL once, and writes the
# ODBC data sources els4db-els4 and itt4db-itt4 into unixODBC's user odbc.ini.
# The ELS data source points at $ELS_DB_HOST (default localhost).
# The logins must match Get_Domtronic_Login and Get_DOMITTDBA_Login in src/DATABASE1.vb.
set -euo pipefail

HERE="$(cd "$(dirname "$0")" && pwd)"
ELS_USER=domtronic
ELS_PWD=els4pwd
ITT_USER=domittdba
ITT_PWD=itt4pwd
ELS_HOST="${ELS_DB_HOST:-localhost}"
DRIVER="PostgreSQL Unicode"

if ! command -v pg_ctlcluster >/dev/null || ! command -v odbcinst >/dev/null \
   || ! grep -qs "^\[$DRIVER\]" /etc/odbcinst.ini; then
    apt-get update -qq && apt-get install -y postgresql-15 odbc-postgresql unixodbc >/dev/null
fi

if ! pg_lsclusters -h | grep -q '^15 \+main .* online'; then
    pg_ctlcluster 15 main start
fi
for _ in $(seq 1 30); do
    pg_isready -q && break
    sleep 1
done

pgsql() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 "$@"; }

# Login and database; the SQL is loaded as the login, so it owns its tables and views (read
# through stdin, so the postgres user needs no access to the checkout).
setup_db() {
    local user="$1" pwd="$2" db="$3" sqlfile="$4"
    pgsql -d postgres -v user="$user" -v pwd="$pwd" <<'SQL'
SELECT format('CREATE ROLE %I LOGIN', :'user')
 WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = :'user') \gexec
SELECT format('ALTER ROLE %I PASSWORD %L', :'user', :'pwd') \gexec
SQL
    local exists
    exists="$(pgsql -d postgres -At -v db="$db" <<<"SELECT 1 FROM pg_database WHERE datname = :'db'")"
    if [ -z "$exists" ]; then
        runuser -u postgres -- createdb -O "$user" "$db"
        if ! pgsql -d "$db" -1 -c "SET ROLE $user" -f - <"$sqlfile"; then
            runuser -u postgres -- dropdb "$db"
            echo "db-setup: loading $sqlfile failed" >&2
            exit 1
        fi
    fi
}
setup_db "$ELS_USER" "$ELS_PWD" els4 "$HERE/stubs/els4db/els4.sql"
setup_db "$ITT_USER" "$ITT_PWD" itt4 "$HERE/src/itt4.sql"

# The user data sources file unixODBC reads ($ODBCINI, else ~/.odbc.ini); odbcinst keeps the
# file's other sections and replaces the keys given here.
tmp="$(mktemp)"
cat >"$tmp" <<EOF
[els4db-els4]
Driver=$DRIVER
Servername=$ELS_HOST
Port=5432
Database=els4

[itt4db-itt4]
Driver=$DRIVER
Servername=localhost
Port=5432
Database=itt4
EOF
odbcinst -i -s -h -f "$tmp" >/dev/null
rm -f "$tmp"
echo "db-setup: databases els4 and itt4 ready; DSNs in $(odbcinst -j | sed -n 's/^USER DATA SOURCES\.*: //p')"
