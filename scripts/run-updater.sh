#!/usr/bin/env bash
# Runs ZTUpdater1 as the service's Updater starts it, with the two installer packages: the current one and the
# new one. With the stand-ins of msiexec and the service control manager (stubs/windows-tools) it installs the new
# package (recorded in .run/windows-tools/windows-tools.log), swaps the two files and starts VelbeDexService when
# it is not running. Its log is <ProgramFiles>/Ixmenex/ZTUpdaterLog.txt (/opt/Ixmenex under Mono).
# Usage: scripts/run-updater.sh CURRENT.msi NEW.msi
set -u
[ $# -eq 2 ] || { echo "usage: $0 CURRENT.msi NEW.msi" >&2; exit 2; }
ROOT=$(cd "$(dirname "$0")/.." && pwd)
UPD=$ROOT/ZTUpdater1/src/bin/Debug/net48/ZTUpdater1.exe
[ -f "$UPD" ] || dotnet build "$ROOT/ZTUpdater1/src/ZTUpdater1.csproj" -v q -nologo >/dev/null || exit 1
export LANG=en_AU.UTF-8 WINDOWS_TOOLS_STATE=$ROOT/.run/windows-tools
export PATH=$ROOT/stubs/windows-tools:$PATH
mkdir -p "$WINDOWS_TOOLS_STATE" /opt/Ixmenex
exec mono "$UPD" "$(realpath "$1")" "$(realpath "$2")"
