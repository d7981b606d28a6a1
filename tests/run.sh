#!/usr/bin/env bash
# Installs what the build and the tests need (as root, on Debian), builds the control, its tests
# and the example, and runs the tests under Mono with Xvfb as the display.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
apt-get update -qq
apt-get install -y -qq mono-complete xvfb xauth locales > /dev/null
localedef -i en_US -f ISO-8859-1 en_US.ISO-8859-1
dotnet build tests/InteropConvert.Tests.vbproj
dotnet build example/InteropConvert.Example.vbproj
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
LC_ALL=en_US.ISO-8859-1 MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Debug/net48/InteropConvert.Tests.dll -parallel none
