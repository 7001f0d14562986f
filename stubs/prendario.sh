#!/usr/bin/env bash
# Stand-in del programa principal Prendario de la sucursal y de los servidores de sus bases:
# arranca el PostgreSQL de Debian de esta máquina, crea los roles postgres y sync_user con las
# contraseñas de Driver y DriverPrendario, las bases senet y central_db con db/*.sql y unas filas
# de muestra en senet (stubs/senet_muestra.sql), y escribe los valores Sucursal, Server y
# ServerPrendario donde GetSetting los lee bajo Mono. Se puede correr una y otra vez (como root).
set -e
cd "$(dirname "$0")/.."

service postgresql start >/dev/null
sql() { runuser -u postgres -- env PGOPTIONS=--client-min-messages=warning psql -q -v ON_ERROR_STOP=1 "$@"; }
until sql -c 'select 1' >/dev/null 2>&1; do sleep 1; done

sql -c "alter role postgres password 'YOUR_LOCAL_DB_PASSWORD'"
[ -n "$(sql -tAc "select 1 from pg_roles where rolname = 'sync_user'")" ] || sql -c "create role sync_user login"
sql -c "alter role sync_user password 'YOUR_SERVER_DB_PASSWORD'"
[ -n "$(sql -tAc "select 1 from pg_database where datname = 'senet'")" ] || sql -c "create database senet"
[ -n "$(sql -tAc "select 1 from pg_database where datname = 'central_db'")" ] || sql -c "create database central_db owner sync_user"
sql -d senet -f db/senet.sql -f stubs/senet_muestra.sql
sql -d central_db -c "set role sync_user" -f db/central_db.sql

claves="$HOME/.mono/registry/CurrentUser/software/vb and vba program settings/prendario/keys"
mkdir -p "$claves"
cat > "$claves/values.xml" <<XML
<values>
<value name="Sucursal" type="string">S01</value>
<value name="Server" type="string">127.0.0.1</value>
<value name="ServerPrendario" type="string">127.0.0.1</value>
</values>
XML
