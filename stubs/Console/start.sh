#!/usr/bin/env bash
# Starts the host console stand-in on a database it prepares: installs the module, adds a user, the company
# and a branch whose folder holds a sample layout, then runs option GAV for that branch.
# Needs the PostgreSQL role guardata/guardata of .ci/run. GUARDATA_WORK (folder) and GUARDATA_DB (database) may be set.
set -euo pipefail
root=$(cd "$(dirname "$0")/../.." && pwd)
dotnet build "$root/stubs/Console/HostConsole.vbproj" -nologo -v q >/dev/null
exe=$root/stubs/Console/bin/Debug/net48/HostConsole.exe
work=${GUARDATA_WORK:-/tmp/guardata-start}; db=${GUARDATA_DB:-guardata_start}
rm -rf "$work"; mkdir -p "$work/sucursal" "$work/tmp"
PGPASSWORD=guardata psql -h 127.0.0.1 -U guardata -d guardata -qc "DROP DATABASE IF EXISTS $db" -c "CREATE DATABASE $db"
conn="Data Source=127.0.0.1,5432;Initial Catalog=$db;User ID=guardata;Password=guardata"
printf 'SystemConnectionString=%s\nEstuderConnectionString=%s\nPassConnectionString=%s\nMailPickupDirectory=%s\n' \
  "$conn" "$conn" "$conn" "$work/mail" > "$work/LORVAVEX.config"
cd "$work"
export TMPDIR="$work/tmp"   # the host's temporary folder, where the module's default import folders go
host() { if command -v xvfb-run >/dev/null; then xvfb-run -a mono "$exe" "$@"; else mono "$exe" "$@"; fi; }
host --add-user ana secreto Ana
host --install ana secreto
host --add-record eFact_CompanyInfo rfc=AAA010101AAA "razonSocial=Empresa Demo SA"
branch=$(host --add-record aud_sucursales "ImportFilePath=$work/sucursal" | tail -1)
cp "$root/stubs/Console/sample-layout.txt" "$work/sucursal/layout.txt"
host 1 ana secreto GAV "$branch"
