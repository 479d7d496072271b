#!/usr/bin/env bash
# Builds the monitor, the installer check, the stand-ins and the tests, then runs every test under
# Xvfb, with the modem-line stand-in preloaded for the serial tests.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/tests.vbproj -nologo -clp:ErrorsOnly
mkdir -p stubs/bin
gcc -shared -fPIC -o stubs/bin/libptyioctl.so stubs/ptyioctl.c -ldl
cd tests/bin/Debug/net48
MONO_IOMAP=all xvfb-run -a env LD_PRELOAD="$PWD/../../../../stubs/bin/libptyioctl.so" \
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests.dll "$@"
