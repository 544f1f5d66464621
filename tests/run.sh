#!/bin/bash
# Installs what is missing (Debian's Mono and Xvfb), builds, and runs the tests under Xvfb with
# a home of their own (the Mono registry and My Documents live there).
set -e
cd "$(dirname "$0")/.."
packages="mono-devel libmono-system-windows-forms4.0-cil xvfb xauth"
if ! dpkg -s $packages >/dev/null 2>&1; then
    apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
dotnet build AdvancedExcelTemplatesAddIn.slnx
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
cd tests/bin/Debug/net48
HOME="$(mktemp -d)" MONO_IOMAP=all timeout 1200 xvfb-run -a mono "$runner" AdvancedExcelTemplatesAddIn.Tests.dll
