#!/bin/bash
# Installs what is missing (Debian's mono-complete and xvfb), builds, and runs the tests under Mono
# with an X display from Xvfb.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb
fi
dotnet build tests/Di808Calibration.Tests
out=$PWD/tests/Di808Calibration.Tests/bin/Debug/net48
./mono-config.sh "$out/mono.config"
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
MONO_CONFIG="$out/mono.config" timeout 600 xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
    "$out/Di808Calibration.Tests.dll" -noappdomain -parallel none
