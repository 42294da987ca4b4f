#!/usr/bin/env bash
# Starts the stand-ins of the hosts this machine lacks: PostgreSQL (role sped), the SQL Server stand-in
# (127.0.0.1:1433), Azurite (blob storage, 127.0.0.1:10000) and the SMTP stand-in (127.0.0.1:2525).
# Logs and pids in /tmp/sped-stubs; "bash stubs/inicia.sh para" stops them.
set -u
cd "$(dirname "$0")/.."
L=/tmp/sped-stubs; mkdir -p $L
if [ "${1:-}" = para ]; then
  for f in $L/*.pid; do [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null; rm -f "$f"; done
  exit 0
fi
espera() { for i in $(seq 1 120); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.5; done; echo "porta $1 não respondeu"; return 1; }
read -r v c _ < <(pg_lsclusters -h | head -1)
pg_ctlcluster "$v" "$c" start 2>/dev/null
espera 5432
su postgres -c "psql -qtc \"SELECT 1 FROM pg_roles WHERE rolname = 'sped'\"" | grep -q 1 || \
  su postgres -c "psql -qc \"CREATE ROLE sped LOGIN SUPERUSER PASSWORD 'sped'\""
dotnet build stubs/SqlServer -c Release -v q -nologo 2>&1 | grep -E " error " ; dotnet build stubs/Smtp -c Release -v q -nologo 2>&1 | grep -E " error "
inicia() { nome=$1; shift; nohup "$@" > $L/$nome.log 2>&1 & echo $! > $L/$nome.pid; }
(echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null || inicia sqlserver dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll
(echo > /dev/tcp/127.0.0.1/2525) 2>/dev/null || inicia smtp dotnet stubs/Smtp/bin/Release/net10.0/Smtp.dll 2525 /tmp/smtp-recebidos
command -v azurite-blob > /dev/null || npm install -g --silent azurite@3 > /dev/null 2>&1
(echo > /dev/tcp/127.0.0.1/10000) 2>/dev/null || inicia azurite azurite-blob --blobHost 127.0.0.1 --blobPort 10000 --location $L/azurite --skipApiVersionCheck --loose --disableTelemetry
espera 1433 && espera 2525 && espera 10000
