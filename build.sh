#!/usr/bin/env bash
# Builds every part and runs every test under Mono. Exits non-zero on any failure.
# Starts Xvfb and the local test servers (.ci/servers.sh) where they are not running, and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
STOP=""
trap 'eval "$STOP"' EXIT
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :99 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  STOP="kill $! 2>/dev/null;"
  export DISPLAY=:99
  sleep 1
fi
STOP="$STOP $(.ci/servers.sh | tr '\n' ';')"
dotnet build selnoNia.sln -nologo -v q -clp:ErrorsOnly
RUNNER="$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)"
# The tests run with a HOME of their own, so the user's Documents\Daldarix folder is left alone.
TESTHOME="$(mktemp -d)"
STOP="$STOP rm -rf $TESTHOME;"
HOME="$TESTHOME" mono "$RUNNER" tests/ProductTests/bin/Debug/ProductTests.dll -parallel none "$@"
