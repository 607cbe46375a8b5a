#!/bin/bash
# Builds the whole solution and runs the tests under Xvfb and Mono.
set -e
cd "$(dirname "$0")/.."
dotnet build ElreFen.slnx
RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
# A home folder of the run's own, so no file dialog settings that other programs left there count
export HOME="$(mktemp -d)"
timeout 1800 xvfb-run -a mono "$RUNNER" tests/ElreFen.Tests/bin/Debug/net48/ElreFen.Tests.dll -parallel none "$@"
