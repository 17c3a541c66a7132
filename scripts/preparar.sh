#!/usr/bin/env bash
# Instala y arranca MariaDB (paquete de Debian) y crea el usuario seltefen de la aplicación.
set -euo pipefail
export DEBIAN_FRONTEND=noninteractive
if ! command -v mariadbd >/dev/null; then
  apt-get update
  apt-get install -y mariadb-server
fi
service mariadb start >/dev/null 2>&1 || true
for _ in $(seq 60); do mariadb -e "SELECT 1" >/dev/null 2>&1 && break; sleep 1; done
for servidor in localhost 127.0.0.1; do
  mariadb -e "CREATE USER IF NOT EXISTS 'seltefen'@'$servidor' IDENTIFIED BY 'seltefen'; GRANT ALL PRIVILEGES ON *.* TO 'seltefen'@'$servidor';"
done
