#!/usr/bin/env bash
# Installiert, was fehlt, legt die Testdatenbank frisch an, baut alles und fuehrt alle Tests aus.
set -euo pipefail
oben=$(cd "$(dirname "$0")/.." && pwd)
port=${PKTO_PGPORT:-55432}
bash "$oben/scripts/datenbank.sh" pkto_test --neu
export PKTO_TEST_DB="Host=127.0.0.1;Port=$port;Username=postgres;Database=pkto_test"
cd "$oben"
dotnet build PktoImport.slnx
xvfb-run -a dotnet test PktoImport.slnx --no-build -m:1
