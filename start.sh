#!/bin/bash
# Runs the service as its users do, on this machine: the SQL Server stand-in (stubs/) on run/gps.db, made from
# src/schema.sql, then the service under mono-service, both pointed at 127.0.0.1 through its .exe.config.
set -e
cd "$(dirname "$0")"
export LANG=es_AR.UTF-8 TZ=America/Argentina/Buenos_Aires
dotnet build stubs -o run/stubs -v q -nologo
dotnet build src -o run -v q -nologo
cd run
[ -f gps.db ] || sqlite3 gps.db < ../src/schema.sql
sed -i 's/192\.168\.0\.3/127.0.0.1,14330/; s/203\.0\.113\.49/127.0.0.1/' EnvioVirlocServicio.exe.config
mono stubs/SqlServerStandIn.exe gps.db 14330 &
trap 'kill $!' EXIT
mono-service --no-daemon -l:servicio.lock EnvioVirlocServicio.exe
