#!/bin/bash
# Drops and recreates the databases on 127.0.0.1:5432 (role sped) and loads each schema: bash db/carrega.sh
set -e
cd "$(dirname "$0")"
export PGPASSWORD="${PGPASSWORD:-sped}" PGOPTIONS="-c client_min_messages=warning"
P="psql -h 127.0.0.1 -p 5432 -U sped -q -v ON_ERROR_STOP=1"
for par in banco_principal:banco_principal mobile:mobile sgp_data:sgp_data sgp_nuvem:sgp_nuvem sgp:sgp_postgres sfa:sfa; do
  db="${par%%:*}"
  $P -d postgres -c "DROP DATABASE IF EXISTS $db WITH (FORCE)" -c "CREATE DATABASE $db" \
     -c "ALTER DATABASE $db SET DateStyle = 'ISO, DMY'"
  $P -d "$db" -f "${par#*:}.sql"
  echo "$db: ok"
done
