#!/usr/bin/env bash
# Starts the Videos plug-in window (VideosNET) in the stand-in CRM host (stubs/MaxWinHost).
# Usage: 002_VideosNET/start.sh [DSN:MAS_VideoStore | <plain path>]
#   "DSN:..." is an SQL database (MaAccess data access), a plain path a Pervasive one (ODBC data access).
set -e
cd "$(dirname "$0")/.."
. stubs/crm/crm.sh start
host=stubs/MaxWinHost/bin/Debug/net48/MaxWinHost.exe plugin=002_VideosNET/src/bin/Debug/net48/VideosNET.dll
[ -f "$host" ] || dotnet build stubs/MaxWinHost/MaxWinHost.csproj -nologo -v:q
[ -f "$plugin" ] || dotnet build 002_VideosNET/src/VideosNET.vbproj -nologo -v:q
exec mono "$host" "${1:-DSN:MAS_VideoStore}" "$plugin"
