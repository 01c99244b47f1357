#!/usr/bin/env bash
# Builds the script and starts it in the stand-in host, in the shipped data folder (src/, laid out like
# the game folder). Commands come from standard input (see README.md).
set -eo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
dotnet build "$here/src/SupermanDotNet.vbproj" -v q -nologo >&2
cd "$here/src"
exec mono "$here/src/bin/Debug/net48/ScriptHost.exe" "$here/src/bin/Debug/net48/SupermanDotNet.dll"
