#!/usr/bin/env bash
# Starts what the tests and the web application need on this machine: MariaDB with the settings of the
# SQL Server stand-in, and the stand-in itself on 127.0.0.1, port $SQLSTANDIN_PORT (default 14330).
set -euo pipefail
cd "$(dirname "$0")/.."
port=${SQLSTANDIN_PORT:-14330}
open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
install -m 644 stubs/SqlServerStandIn/mariadb.cnf /etc/mysql/mariadb.conf.d/90-sqlstandin.cnf
if [ "$(mysql -Nse 'select @@lower_case_table_names' 2>/dev/null)" != 1 ]; then service mariadb restart >/dev/null; fi
if ! open "$port"; then
  dotnet build -c Release stubs/SqlServerStandIn -o /tmp/sqlstandin >/dev/null
  SQLSTANDIN_PORT=$port setsid nohup dotnet /tmp/sqlstandin/SqlServerStandIn.dll > /tmp/sqlstandin.log 2>&1 &
  for i in $(seq 60); do open "$port" && break; sleep 1; done
fi
open "$port" || { cat /tmp/sqlstandin.log; exit 1; }
bash scripts/mail.sh
# A display for the installer's Windows Forms tests.
kill -0 $(cat /tmp/.X99-lock 2>/dev/null) 2>/dev/null || (setsid nohup Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &)
