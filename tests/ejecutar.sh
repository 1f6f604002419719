#!/usr/bin/env bash
# Builds DescarOC and its tests and runs them under Mono on a virtual display, against the
# stand-ins that stubs/iniciar.sh starts. The tests empty the stand-ins' database and folders.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/iniciar.sh
dotnet build tests -v q -nologo
RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
xvfb-run -a mono "$RUNNER" tests/bin/Debug/DescarOC.Tests.dll | tee /tmp/descaroc-pruebas.log
status=${PIPESTATUS[0]}
set -e
# The closing line in the plain form: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' /tmp/descaroc-pruebas.log |
    while read -r total errors failed skipped; do
        echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
    done
exit "$status"
