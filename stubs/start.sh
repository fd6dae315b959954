#!/usr/bin/env bash
# Starts what the stand-ins need: the local PostgreSQL server, with a superuser role for this
# user, and the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:${SQLSERVER_PORT:-1433}.
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=${SQLSERVER_PORT:-1433}
service postgresql start >/dev/null
user=$(whoami)
if ! runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_roles WHERE rolname = '$user'" | grep -q 1; then
    runuser -u postgres -- createuser --superuser "$user"
fi
dotnet build "$here/SqlServer/SqlServer.vbproj" -o "$here/SqlServer/bin/run" -v q -nologo
nohup dotnet "$here/SqlServer/bin/run/SqlServer.dll" >"${TMPDIR:-/tmp}/sqlserver-standin.log" 2>&1 &
for _ in $(seq 100); do
    (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && exit 0
    sleep 0.2
done
echo "The SQL Server stand-in did not start; see ${TMPDIR:-/tmp}/sqlserver-standin.log" >&2
exit 1
