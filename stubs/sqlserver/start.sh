#!/usr/bin/env bash
# Stand-in for SQL Server: starts MariaDB, loads schema.sql and starts the TDS stand-in on 127.0.0.1:14330.
# Idempotent; run as root from any folder. The stand-in logs to /tmp/tdsserver.log.
set -euo pipefail
here="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
up() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_for() { for _ in $(seq 120); do up "$1" && return 0; sleep 0.5; done; echo "nothing answers on port $1" >&2; return 1; }

if ! up 3306; then
  service mariadb start >/dev/null 2>&1 || {
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    setsid nohup mysqld_safe --user=mysql >/tmp/mariadb.log 2>&1 </dev/null &
  }
fi
for _ in $(seq 120); do mysqladmin -uroot status >/dev/null 2>&1 && break; sleep 0.5; done

if [ -f "$here/schema.sql" ]; then mysql -uroot < "$here/schema.sql"; fi

if ! up 14330; then
  (cd "$here/TdsServer" && dotnet build -c Release -nologo -v q >/tmp/tdsserver-build.log 2>&1) || { cat /tmp/tdsserver-build.log >&2; exit 1; }
  setsid nohup dotnet "$here/TdsServer/bin/Release/net10.0/TdsServer.dll" 14330 >/tmp/tdsserver.log 2>&1 </dev/null &
  wait_for 14330
fi
