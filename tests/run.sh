#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono (on Xvfb when there is no display).
# The stand-in server must be running at NOTIFICATIONS_SERVER (default http://127.0.0.1:5080).
# The tests write the program's settings (SERVERURL, DEVICEID, GROUPS) into the current user's registry.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/Notifications.Tests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
cd tests/bin/Debug/net48
export MONO_IOMAP=all
run=(mono "$runner" Notifications.Tests.dll -noappdomain -parallel none)
if [ -z "${DISPLAY:-}" ]; then xvfb-run -a "${run[@]}"; else "${run[@]}"; fi
