#!/usr/bin/env bash
# Start command of the 003 example: sets up the CRM stand-in, builds if needed, runs every job under mono.
cd "$(dirname "$0")/../.." || exit 1
. stubs/crm/crm.sh start || exit 1
exe=003_Authentication/example/bin/Debug/net48/Example.exe
if [ ! -f "$exe" ] || [ -n "$(find 003_Authentication/src 003_Authentication/example -name '*.cs' -newer "$exe")" ]; then
  dotnet build 003_Authentication/example/Example.csproj -nologo -v:q -clp:ErrorsOnly || exit 1
fi
exec mono "$exe" "$@"
