#!/usr/bin/env bash
# Installs what LoadSampleData needs on Debian, builds it and starts the stand-ins of stubs/, then
#   bash run.sh test    runs the tests
#   bash run.sh start   starts the program
set -e
cd "$(dirname "$0")"
missing=$(for p in mono-devel xvfb libgdiplus mariadb-server; do dpkg -s $p >/dev/null 2>&1 || echo $p; done)
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi
# dbhost.example, the SQL Server and Analysis Services host that the program names, is this machine
grep -q 'dbhost\.example' /etc/hosts || echo '127.0.0.1 dbhost.example' >> /etc/hosts
mariadb -e '' 2>/dev/null || service mariadb start
mariadb -e 'USE SavingsMart' 2>/dev/null || mariadb < db/SavingsMart.sql
dotnet build -v q stubs/Servers
dotnet build -v q tests
mono stubs/Servers/bin/Debug/net48/Servers.exe &
trap 'kill $(jobs -p)' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.2; done
if [ -z "$DISPLAY" ]; then
  Xvfb :99 &
  export DISPLAY=:99
fi
case "$1" in
  test) dotnet test tests --no-build ;;
  start) mono src/bin/Debug/net48/LoadSampleData.exe ;;
esac
