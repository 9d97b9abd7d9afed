#!/bin/bash
# Installs what the program needs (Debian's packages; the build brings its NuGet packages), builds it, and then:
#   bash run.sh test              runs the tests on an Xvfb display, with the SQL Server stand-in
#   bash run.sh start [-SETUP-]   starts the wizard under Mono, with the SQL Server stand-in
#   bash run.sh install           only installs
set -e
cd "$(dirname "$0")"
packages="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil
  libmono-system-xml-linq4.0-cil libmono-sqlite4.0-cil xvfb xauth krb5-kdc krb5-admin-server krb5-user"
if ! dpkg -s $packages > /dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends $packages > /dev/null
fi
[ "$1" = install ] && exit 0
dotnet build -c Release -nologo -v q tests/Tests.vbproj
dotnet build -c Release -nologo -v q stubs/SqlServer/SqlServerStandIn.vbproj
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:99
  Xvfb :99 -screen 0 1024x768x24 > /dev/null 2>&1 &
  sleep 1
fi
if [ "$1" = start ]; then
  shift
  exec stubs/sqlserver.sh mono src/bin/Release/net48/DbPackInstaller.exe "$@"
fi
nuget=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
set +e
stubs/sqlserver.sh mono "$nuget/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Release/net48/Tests.exe -parallel none -noshadow -verbose 2>&1 | tee /tmp/dbpack-tests.log
status=${PIPESTATUS[0]}
summary=$(grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' /tmp/dbpack-tests.log | tr -dc '0-9,')
IFS=, read -r total errors failed skipped <<< "${summary:-0,1,0,0}"
echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed"
exit $status
