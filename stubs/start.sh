#!/usr/bin/env bash
# The start command: starts the SQL Server stand-in on 127.0.0.1 (port AUP_SQL_PORT, 14330 unless
# set; its databases in ./data) unless it already listens there, then runs the host stand-in
# with one job: stubs/start.sh [--hidden] JOB [ARGS]. Build first (see README.md).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
export AUP_SQL_PORT=${AUP_SQL_PORT:-14330}
listening() { (exec 3<>"/dev/tcp/127.0.0.1/$AUP_SQL_PORT") 2>/dev/null; }
if ! listening; then
  mkdir -p data
  nohup mono "$here/SqlServer/bin/Debug/net48/SqlServer.exe" "$AUP_SQL_PORT" "$PWD/data" "$here/../src/Schema" >data/sqlserver.log 2>&1 &
  for _ in $(seq 50); do listening && break; sleep 0.2; done
fi
export PATH="$here/bin:$PATH" MONO_IOMAP=all
run=(mono "$here/Host/bin/Debug/net48/Host.exe" "$@")
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a "${run[@]}")
exec "${run[@]}"
