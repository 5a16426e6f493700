#!/usr/bin/env bash
# The test command (README): builds everything, starts PostgreSQL with a fresh demo company and the
# SQL Server stand-in (stubs/services.sh), then runs the xunit tests under Mono and Xvfb with Polish settings.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build JKImportWyciagow.slnx -nologo -v q
bash stubs/services.sh start
bash stubs/services.sh reset-demo
export LANG=pl_PL.UTF-8 LC_ALL=pl_PL.UTF-8 MONO_IOMAP=all
# Mono's file dialog opens at the desktop folder and stops on a warning when it is missing.
mkdir -p "$HOME/Desktop"
export ERP_STANDIN_CONNECTION="Data Source=127.0.0.1;User ID=sa;Password=demo"
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
set +e
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/JKImportWyciagow.Tests/bin/Debug/net48/JKImportWyciagow.Tests.dll -parallel none -noshadow -noappdomain | tee /tmp/jk_testy.log
rc=${PIPESTATUS[0]}
set -e
# The plain closing line: "N passed, N failed".
podsumowanie=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" /tmp/jk_testy.log | tail -1 || true)
if [ -n "$podsumowanie" ]; then
  t=$(sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/' <<<"$podsumowanie")
  read -r total errors failed skipped <<<"$t"
  echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
fi
exit $rc
