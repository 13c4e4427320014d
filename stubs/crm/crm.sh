#!/usr/bin/env bash
# Stand-in for the CRM's database server and machine set-up (see shared/DESIGN.md section 2).
# Use: `. stubs/crm/crm.sh` (starts what is not running, loads schema and seed rows, exports the
# environment), `stubs/crm/crm.sh env` (prints the exports), `stubs/crm/crm.sh stop`.
# Idempotent: a second run reuses the running server and re-applies the idempotent SQL.
CRM_ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/../.." && pwd)"
export CRM_WORK="${CRM_WORK:-$CRM_ROOT/.work/crm}"
export CRM_DB_PORT="${CRM_DB_PORT:-13306}"
export CRM_DB_SOCKET="$CRM_WORK/mysqld.sock"
export CRM_DB_USER=crm CRM_DB_PASSWORD=crm
export CRM_AB_DB=VideoStore CRM_AB_NAME="Video Store" CRM_CONFIG_DB=MaConfig
export ODBCINI="$CRM_WORK/odbc.ini"
export MONO_REGISTRY_PATH="$CRM_WORK/registry"
export NTLM_USER_FILE="$CRM_WORK/ntlm_users"
export CRM_SQLSERVER_PORT="${CRM_SQLSERVER_PORT:-11433}"
export MONO_IOMAP=all

crm_sql() { mariadb --protocol=socket -S "$CRM_DB_SOCKET" -uroot "$@"; }

crm_stop() {
  for pidfile in "$CRM_WORK"/*.pid; do
    [ -f "$pidfile" ] || continue
    kill "$(cat "$pidfile")" 2>/dev/null
    rm -f "$pidfile"
  done
}

# Writes one registry value the way Mono's registry keeps it: a folder per key (lower case),
# values.xml holding the values. Usage: crm_reg 'Software\Key\Sub' NAME VALUE
crm_reg() {
  local dir="$MONO_REGISTRY_PATH/LocalMachine/$(echo "$1" | tr '\\' '/' | tr 'A-Z' 'a-z')"
  mkdir -p "$dir"
  local file="$dir/values.xml"
  # A temporary file per process, and the <values> line written anew: concurrent starts cannot corrupt the file.
  { echo '<values>'; [ -f "$file" ] && grep -v -e "name=\"$2\"" -e 'values>' "$file" || true
    printf '<value name="%s" type="string">%s</value>\n</values>\n' "$2" "$3"; } > "$file.$$"
  mv "$file.$$" "$file"
}

crm_start() {
  mkdir -p "$CRM_WORK"
  if ! crm_sql -e 'SELECT 1' >/dev/null 2>&1; then
    if [ ! -d "$CRM_WORK/data/mysql" ]; then
      mariadb-install-db --user=root --datadir="$CRM_WORK/data" --auth-root-authentication-method=socket \
        --skip-test-db >"$CRM_WORK/install.log" 2>&1 || { cat "$CRM_WORK/install.log"; return 1; }
    fi
    mariadbd --no-defaults --user=root --datadir="$CRM_WORK/data" --socket="$CRM_DB_SOCKET" \
      --bind-address=127.0.0.1 --port="$CRM_DB_PORT" --lower-case-table-names=1 \
      --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
      --pid-file="$CRM_WORK/mariadbd.pid.server" --log-error="$CRM_WORK/mariadbd.log" </dev/null >/dev/null 2>&1 &
    echo $! > "$CRM_WORK/mariadbd.pid"
    for _ in $(seq 1 60); do crm_sql -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 0.5; done
    crm_sql -e 'SELECT 1' >/dev/null || { cat "$CRM_WORK/mariadbd.log"; return 1; }
  fi
  # Databases, schema and seed rows: stubs/crm/sql/<database>/*.sql in name order.
  for dbdir in "$CRM_ROOT"/stubs/crm/sql/*/; do
    local db; db="$(basename "$dbdir")"
    crm_sql -e "CREATE DATABASE IF NOT EXISTS \`$db\`"
    for f in "$dbdir"*.sql; do
      [ -f "$f" ] && { crm_sql "$db" < "$f" || return 1; }
    done
  done
  crm_sql -e "CREATE USER IF NOT EXISTS '$CRM_DB_USER'@'localhost' IDENTIFIED BY '$CRM_DB_PASSWORD';
    CREATE USER IF NOT EXISTS '$CRM_DB_USER'@'127.0.0.1' IDENTIFIED BY '$CRM_DB_PASSWORD';
    GRANT ALL ON *.* TO '$CRM_DB_USER'@'localhost'; GRANT ALL ON *.* TO '$CRM_DB_USER'@'127.0.0.1';"

  # ODBC data sources on the address book.
  : > "$ODBCINI"
  # OPTION=2: an UPDATE counts the rows it matched, not only those it changed (as the CRM's own server does).
  for dsn in "$CRM_AB_DB" "MAS_$CRM_AB_DB"; do
    printf '[%s]\nDriver=MariaDB Unicode\nSERVER=localhost\nSOCKET=%s\nDATABASE=%s\nUSER=%s\nPASSWORD=%s\nOPTION=2\n\n' \
      "$dsn" "$CRM_DB_SOCKET" "$CRM_AB_DB" "$CRM_DB_USER" "$CRM_DB_PASSWORD" >> "$ODBCINI"
  done
  # And on the configuration database (stubs/MaConfigLib reads the workspaces through it).
  printf '[%s]\nDriver=MariaDB Unicode\nSERVER=localhost\nSOCKET=%s\nDATABASE=%s\nUSER=%s\nPASSWORD=%s\n\n' \
    "$CRM_CONFIG_DB" "$CRM_DB_SOCKET" "$CRM_CONFIG_DB" "$CRM_DB_USER" "$CRM_DB_PASSWORD" >> "$ODBCINI"

  # Registry values the programs read.
  # 004_IxneDor's "Import from Excel" item: the default value of the key ...\Customization\EXCEL.
  crm_reg 'Software\Valraria Software\Customization\EXCEL' '' yes
  # 003_Authentication's NetMaConfig: the configuration database and its SQL logins (stubs/crm/sql/MaConfig).
  local sys='Software\Valraria Software\Valraria\Common\Sys'
  crm_reg "$sys" DB_NAME "$CRM_CONFIG_DB"
  crm_reg "$sys" WEBTOKEN_USERID MATOKEN; crm_reg "$sys" WEBTOKEN_PASSWORD Tok3n.Pass
  crm_reg "$sys" SERVICE_USERID MACONFIG; crm_reg "$sys" SERVICE_PASSWORD C0nfig.Pass
  crm_reg "$sys" SYSTEM_ID MASYSTEM; crm_reg "$sys" SYSTEM_AUTH Syst3m.Pass

  # The SQL Server stand-in (stubs/SqlServer) for 003. Integrated logins: the Windows account of NTLM_USER_FILE
  # (CRM\<Unix user>) logs in to MariaDB as the account named 'CRM\<user>' with the same password.
  printf 'CRM:%s:crm\n' "$(id -un)" > "$NTLM_USER_FILE"
  local host; for host in localhost 127.0.0.1; do
    crm_sql -e "CREATE USER IF NOT EXISTS 'CRM\\\\$(id -un)'@'$host' IDENTIFIED BY 'crm';
      GRANT ALL ON \`$CRM_CONFIG_DB\`.* TO 'CRM\\\\$(id -un)'@'$host'; GRANT ALL ON \`$CRM_AB_DB\`.* TO 'CRM\\\\$(id -un)'@'$host';"
  done
  if ! (: <"/dev/tcp/127.0.0.1/$CRM_SQLSERVER_PORT") 2>/dev/null; then
    local exe="$CRM_ROOT/stubs/SqlServer/bin/Debug/net48/SqlServer.exe"
    [ -f "$exe" ] || dotnet build "$CRM_ROOT/stubs/SqlServer/SqlServer.csproj" -nologo -v:q >&2 || return 1
    nohup mono "$exe" </dev/null >"$CRM_WORK/sqlserver.log" 2>&1 &
    echo $! > "$CRM_WORK/sqlserver.pid"
    for _ in $(seq 1 40); do (: <"/dev/tcp/127.0.0.1/$CRM_SQLSERVER_PORT") 2>/dev/null && break; sleep 0.25; done
  fi
  crm_reg 'Software\Valraria Software\Valraria\Common\Sys' DB_SERVER "127.0.0.1,$CRM_SQLSERVER_PORT"
}

crm_env() {
  for v in CRM_WORK CRM_DB_PORT CRM_DB_SOCKET CRM_DB_USER CRM_DB_PASSWORD CRM_AB_DB CRM_AB_NAME \
           CRM_CONFIG_DB ODBCINI MONO_REGISTRY_PATH NTLM_USER_FILE MONO_IOMAP CRM_SQLSERVER_PORT; do
    printf 'export %s=%q\n' "$v" "${!v}"
  done
}

case "${1:-}" in
  stop) crm_stop ;;
  env) crm_start >&2 && crm_env ;;
  *) crm_start ;;
esac
