#!/usr/bin/env bash
# Starts the SQL Server stand-in unless it is running, builds the example (the caller's part) and shows
# one of the library's forms under Mono: ./start.sh logins|permissions|permissions-nocnn|logfile DB|orphans DB|password
# Settings: ELRETIX_SERVER, ELRETIX_LOGIN, ELRETIX_PASSWORD (and the stand-in's ELRETIX_SQL_* settings).
set -euo pipefail
cd "$(dirname "$0")"
bash stubs/SqlServer/start
dotnet build example/Example.vbproj -nologo -v q
exe=example/bin/Debug/net48/ElreTixExample.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe" "$@"; else exec xvfb-run -a mono "$exe" "$@"; fi
