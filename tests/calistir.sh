#!/usr/bin/env bash
# Builds the program, the SQL Server stand-in and the tests, starts the stand-in on a fresh data
# folder with the ERP sample data (port and login as in src/App.config), and runs the tests under Mono.
set -u
cd "$(dirname "$0")/.."
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q || exit 1
dotnet build tests/tests.vbproj -nologo -v q || exit 1
veri=$(mktemp -d)
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 "$veri" sa Rpos.2026 stubs/erp_ornek.sql ERPDB &
sunucu=$!
trap 'kill $sunucu; rm -rf "$veri"' EXIT
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
cd tests/bin/Debug/net48
LANG=tr_TR.UTF-8 MONO_IOMAP=all mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests.dll -noshadow | tee sonuc.txt
rc=${PIPESTATUS[0]}
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/echo "$((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' sonuc.txt | bash
exit $rc
