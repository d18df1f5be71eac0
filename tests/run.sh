#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono and Xvfb, with a fresh settings folder so a
# run never touches the user's own settings, and the stand-ins of stubs/ on PATH.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ContactLensFittingTool.sln -nologo -v:q
export XDG_CONFIG_HOME="$(mktemp -d)" PATH="$PWD/stubs:$PATH" MONO_IOMAP=all
# A temp folder whose name is not plain ASCII, as a user named Zoë has.
export TMPDIR="$(mktemp -d -t Zoë.XXXXXX)"
xvfb-run -a -s "-screen 0 1400x900x24" mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/ContactLensFittingTool.Tests/bin/Debug/net48/ContactLensFittingTool.Tests.dll -parallel none "$@"
