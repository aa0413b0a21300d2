#!/usr/bin/env bash
# Startet das Beispiel (das Vorschaufenster) gegen die lokale Datenbank pkto und legt sie mit
# dem Schema an, wenn sie fehlt. Ohne Desktop unter xvfb-run.
set -euo pipefail
oben=$(cd "$(dirname "$0")/.." && pwd)
port=${PKTO_PGPORT:-55432}
bash "$oben/scripts/datenbank.sh" pkto
export PKTO_DB=${PKTO_DB:-"Host=127.0.0.1;Port=$port;Username=postgres;Database=pkto"}
dotnet build "$oben/PktoImport.Vorschau/beispiel/PktoImportBeispiel.csproj" -nologo -v q
exe=$oben/PktoImport.Vorschau/beispiel/bin/Debug/net48/PktoImportBeispiel.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe"; else exec xvfb-run -a mono "$exe"; fi
