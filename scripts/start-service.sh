#!/usr/bin/env bash
# Starts the service BrineVio (VelbeDexService) the way Windows' service control manager would: the local
# services first (scripts/services.sh), then BrineVio.exe in the foreground, from its bin folder, under the service
# host stand-in (stubs/windows-tools/ServiceHost: the process ends once the service has stopped, also when it stops
# itself), with the stand-ins of the Windows tools it runs (stubs/windows-tools: cmd.exe, net, msiexec) on the
# PATH and its event log in Mono's local event log store. Stop it with Ctrl-C or `kill $(cat .run/windows-tools/VelbeDexService.lock)`.
# Usage: scripts/start-service.sh
set -u
ROOT=$(cd "$(dirname "$0")/.." && pwd)
. "$ROOT/scripts/env.sh"
bash "$ROOT/scripts/services.sh" start || exit 1
BIN=$ROOT/BrineVio/src/bin/Debug/net48
UPD=$ROOT/ZTUpdater1/src/bin/Debug/net48/ZTUpdater1.exe
HOST=$ROOT/stubs/windows-tools/ServiceHost/bin/Debug/net48/ServiceHost.StandIn.exe
[ -f "$BIN/BrineVio.exe" ] && [ -f "$UPD" ] && [ -f "$HOST" ] || { dotnet build "$ROOT/BrineVio/src/BrineVio.vbproj" -v q -nologo &&
  dotnet build "$ROOT/ZTUpdater1/src/ZTUpdater1.csproj" -v q -nologo &&
  dotnet build "$ROOT/stubs/windows-tools/ServiceHost/ServiceHost.csproj" -v q -nologo; } >"$ROOT/.run/service-build.log" 2>&1 ||
  { cat "$ROOT/.run/service-build.log"; exit 1; }

# The practice's locale (Mono takes the culture from LANG): money in dollars, dates day first.
export LANG=en_AU.UTF-8
export WINDOWS_TOOLS_STATE=$ROOT/.run/windows-tools
export MONO_EVENTLOG_TYPE=local:$ROOT/.run/eventlog
export PATH=$ROOT/stubs/windows-tools:$PATH
mkdir -p "$WINDOWS_TOOLS_STATE" "$ROOT/.run/eventlog"
# A lock whose process is gone (killed, or the machine restarted: no BrineVio process of that id, or only its
# unreaped exit) is stale, as `net` counts it; a live service process stops the start.
pid=$(cat "$WINDOWS_TOOLS_STATE/VelbeDexService.lock" 2>/dev/null)
[ "$(cat "/proc/$pid/comm" 2>/dev/null)" = BrineVio ] && ! grep -qs '^State:.Z' "/proc/$pid/status" ||
  rm -f "$WINDOWS_TOOLS_STATE/VelbeDexService.lock"
# The installation the updater works on: <ProgramFiles>\Ixmenex\VelbeDex Service holds ZTUpdater1.exe (Mono's
# ProgramFiles folder is /opt); the service control manager stand-in it uses goes beside both of its places.
INSTALL=/opt/Ixmenex
mkdir -p "$INSTALL/VelbeDex Service" && cp "$UPD" "${UPD%/*}/ServiceController.StandIn.dll" "$INSTALL/VelbeDex Service/" &&
  cp "${UPD%/*}/ServiceController.StandIn.dll" "$INSTALL/" || exit 1
# net start VelbeDexService (the service's self-restart, the updater) runs this script again.
echo "$ROOT/scripts/start-service.sh" >"$WINDOWS_TOOLS_STATE/VelbeDexService.start"
# On Windows the service's process is BrineVio.exe, which ZTUpdater1 waits for by name before it installs; Mono names
# a process after its executable file, so the host runs from a copy of mono by that name.
cp -u "$(readlink -f "$(command -v mono)")" "$WINDOWS_TOOLS_STATE/BrineVio" || exit 1
cd "$BIN" && exec "$WINDOWS_TOOLS_STATE/BrineVio" "$HOST" VelbeDexService BrineVio.exe
