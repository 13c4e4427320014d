#!/usr/bin/env bash
# Starts the 004 customization editor under mono with the CRM stand-in's environment (MONO_IOMAP=all,
# MONO_REGISTRY_PATH with the Excel import key). On a machine without a display: xvfb-run -a 004_IxneDor/start.sh
set -e
cd "$(dirname "$0")/.."
. stubs/crm/crm.sh start
exe=004_IxneDor/src/bin/Debug/net48/IxneDor.exe
[ -f "$exe" ] || dotnet build 004_IxneDor/src/IxneDor.csproj -nologo -v:q -clp:ErrorsOnly
exec mono "$exe"
