#!/usr/bin/env bash
# Builds both parts and runs all tests (part 001's modules under Mono, through the CAD host stand-in).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build 002_HelpSystem/src/HelpSystem.csproj
dotnet build 001_dotNetAlgorithmExpress/tests/Tests.vbproj
MONO_IOMAP=all mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  001_dotNetAlgorithmExpress/tests/bin/Debug/net48/Tests.dll
