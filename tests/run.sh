#!/usr/bin/env bash
# Builds the solution and runs all the tests under Mono on a virtual X display, with HOME in a
# temporary folder so that the settings and logs of the tests stay out of the user's.
set -eu
cd "$(dirname "$0")/.."
dotnet build LanviMex.sln
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net462/xunit.console.exe"
home=$(mktemp -d)
trap 'rm -rf "$home"' EXIT
env -u XDG_CONFIG_HOME HOME="$home" xvfb-run -a mono "$runner" tests/bin/Debug/net462/LanviMex.Tests.dll -parallel none "$@"
