#!/usr/bin/env bash
# Builds everything and runs the tests on this machine (Debian, as root): installs what is missing,
# starts the SQL Server stand-in (stubs/SqlServer/start) and runs the xunit tests under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
pkgs="mono-runtime libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil mono-devel xvfb xauth"
missing=""
for p in $pkgs; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi
# The stand-in keeps its data beside this checkout unless ELRETIX_SQL_DATA says otherwise.
export ELRETIX_SQL_DATA="${ELRETIX_SQL_DATA:-$PWD/.sqlserver-data}"
bash stubs/SqlServer/start
cd tests
xvfb-run -a dotnet test "$@"
