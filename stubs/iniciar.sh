#!/usr/bin/env bash
# Starts what DescarOC reaches on this machine, in place of hosts that can't be had here:
# MariaDB with src/schema.sql loaded (a private instance under $DESCAROC_RUN), the SQL Server
# stand-in ServidorSql on 127.0.0.1:1433 and the order service stand-in ServicioOC on
# 127.0.0.1:8731, which hands out the orders in $DESCAROC_RUN/ordenes. Each runs in the
# background; one already running is left as it is.
set -euo pipefail
cd "$(dirname "$0")/.."
RUN=${DESCAROC_RUN:-/tmp/descaroc}
mkdir -p "$RUN/ordenes"
SOCK="$RUN/mariadb.sock"

esperar() { # port
    for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.2; done
    echo "nada escucha en 127.0.0.1:$1" >&2; return 1
}

if ! mariadb-admin --socket="$SOCK" ping >/dev/null 2>&1; then
    [ -d "$RUN/db/mysql" ] || mariadb-install-db --datadir="$RUN/db" --user=root >/dev/null
    mariadbd --datadir="$RUN/db" --socket="$SOCK" --skip-networking --user=root \
        --pid-file="$RUN/mariadb.pid" --log-error="$RUN/mariadb.log" >/dev/null 2>&1 &
    for _ in $(seq 100); do mariadb-admin --socket="$SOCK" ping >/dev/null 2>&1 && break; sleep 0.2; done
fi
mariadb --socket="$SOCK" -u root <<SQL
CREATE DATABASE IF NOT EXISTS descaroc CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'descaroc'@'localhost' IDENTIFIED BY 'descaroc';
GRANT ALL ON descaroc.* TO 'descaroc'@'localhost';
SQL
mariadb --socket="$SOCK" -u root descaroc < src/schema.sql

for stub in ServidorSql ServicioOC; do
    dotnet build "stubs/$stub" -c Release -o "$RUN/bin/$stub" -v q -nologo >/dev/null
done
if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    dotnet "$RUN/bin/ServidorSql/ServidorSql.dll" 1433 \
        "Server=$SOCK;Protocol=Unix;User ID=descaroc;Password=descaroc;Database=descaroc" >>"$RUN/ServidorSql.log" 2>&1 &
fi
esperar 1433
if ! (exec 3<>/dev/tcp/127.0.0.1/8731) 2>/dev/null; then
    dotnet "$RUN/bin/ServicioOC/ServicioOC.dll" http://127.0.0.1:8731/ "$RUN/ordenes" >>"$RUN/ServicioOC.log" 2>&1 &
    esperar 8731
fi
echo "MariaDB, ServidorSql (1433) y ServicioOC (8731) listos; pedidos en $RUN/ordenes"
