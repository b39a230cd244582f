#!/usr/bin/env bash
# Starts the stand-ins for EDKB01DB2, from the repository root, in data/: the SQL Server and mail
# stand-in in the background (BMS, the EDOKA databases and the sample rows; log and mail in
# data/stand-in.log) and the DB2 database data/DB2.sqlite with its sample rows.
set -e
cd "$(dirname "$0")/.."
mkdir -p data
[ -f data/DB2.sqlite ] || sqlite3 data/DB2.sqlite < stubs/DB2/DB2.sql
dotnet build stubs/SqlServer -v q -nologo
nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 2525 data 001_bms/sql/BMS.sql 002_EDKB01DB2/sql/EDOKA.sql stubs/sample.sql > data/stand-in.log 2>&1 &
until grep -q ready data/stand-in.log; do kill -0 $! || { cat data/stand-in.log; exit 1; }; sleep 1; done
echo "stand-ins running: SQL Server on 127.0.0.1,1433, mail on 2525, DB2 in data/DB2.sqlite"
