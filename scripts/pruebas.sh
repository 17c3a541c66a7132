#!/usr/bin/env bash
# Prepara MariaDB y ejecuta las pruebas; ellas crean su base de datos y arrancan el sustituto de Avant2.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/preparar.sh
dotnet test tests/AccesoAvant.Tests/AccesoAvant.Tests.vbproj
