#!/usr/bin/env bash
# Builds every part and runs every test under Mono. Exits non-zero on any failure.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:99
  sleep 1
fi
dotnet build selnoNia.sln -nologo -v q -clp:ErrorsOnly
RUNNER="$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)"
mono "$RUNNER" tests/ProductTests/bin/Debug/ProductTests.dll -parallel none "$@"
