#!/usr/bin/env bash
# Crea la base de datos gestionseltefen con esquema.sql, arranca el sustituto de Avant2 sobre sus datos
# de muestra e importa con el ejemplo las pólizas emitidas entre las fechas dadas (por defecto, diciembre
# de 2026).
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/preparar.sh
mariadb -e "DROP DATABASE IF EXISTS gestionseltefen; CREATE DATABASE gestionseltefen CHARACTER SET utf8mb4"
mariadb gestionseltefen < lib/bdGestionSeltefen/esquema.sql
export SELTEFEN_BD="Server=127.0.0.1;Database=gestionseltefen;User=seltefen;Password=seltefen"
export AVANT2_URL="http://127.0.0.1:5080/AvantIntegration2_72.svc"
export SLACK_WEBHOOK_URL="http://127.0.0.1:5080/slack"
export SELTEFEN_LOGS="$PWD/logs"
dotnet build stubs/Avant2/Avant2.vbproj -v q -nologo
dotnet build examples/ImportarPolizas/ImportarPolizas.vbproj -v q -nologo
dotnet stubs/Avant2/bin/Debug/net10.0/Avant2.dll --urls http://127.0.0.1:5080 --Avant2:Carpeta="$PWD/stubs/Avant2/datos" --Logging:LogLevel:Default=Warning &
SUSTITUTO=$!
trap 'kill $SUSTITUTO' EXIT
for _ in $(seq 30); do curl -s -o /dev/null http://127.0.0.1:5080/ && break; sleep 1; done
dotnet examples/ImportarPolizas/bin/Debug/net10.0/ImportarPolizas.dll "${1:-2026-12-01}" "${2:-2026-12-31}"
