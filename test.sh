#!/usr/bin/env bash
# Prepara MariaDB (la instala si falta), crea la base de datos invox y su usuario, carga el esquema y pasa los tests
set -euo pipefail
cd "$(dirname "$0")"
export INVOX_BD="${INVOX_BD:-Server=localhost;Database=invox;User ID=invox;Password=invox}"
usuario=$(sed -n 's/.*User ID=\([^;]*\).*/\1/p' <<<"$INVOX_BD")
clave=$(sed -n 's/.*Password=\([^;]*\).*/\1/p' <<<"$INVOX_BD")
if ! dpkg -s mariadb-server >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb <<SQL
CREATE DATABASE IF NOT EXISTS invox;
CREATE USER IF NOT EXISTS '$usuario'@'localhost' IDENTIFIED BY '$clave';
GRANT ALL ON invox.* TO '$usuario'@'localhost';
SQL
mariadb invox <src/INVOX.sql
dotnet test tests
