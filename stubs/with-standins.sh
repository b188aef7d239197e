#!/usr/bin/env bash
# Starts the stand-ins the code needs for the FIM database: the Kerberos realm (sign-in stand-in) and
# the SQL Server stand-in on 127.0.0.1:$SQL_PORT with the attribute rows of $SQL_ATTRIBUTES.
# Then runs the command given, with KRB5_CONFIG, KRB5CCNAME and FIM_SQL_SERVER (the DatabaseServer
# value that points the code at the stand-in) set: `bash stubs/with-standins.sh <command> [args]`.
# Stand-ins already running are kept.
stubs=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
folder=${STANDINS_FOLDER:-/tmp/fim-standins}
port=${SQL_PORT:-14330}
mkdir -p "$folder"
. "$stubs/kerberos/start-realm.sh" "$folder" "$port"
export FIM_SQL_SERVER="localhost,$port"
if ! (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then
  dotnet build "$stubs/SqlServer" -v q -nologo -clp:ErrorsOnly >/dev/null || dotnet build "$stubs/SqlServer" -v q >&2
  nohup mono "$stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" "$port" \
    "$(realpath "${SQL_ATTRIBUTES:-$stubs/SqlServer/attributes.txt}")" > "$folder/sqlserver.log" 2>&1 &
  for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null && break; sleep 0.2; done
fi
exec "$@"
