#!/usr/bin/env bash
# Installs Mono where it is missing (as root), builds the library with its tests and the example,
# and runs the tests under Mono. The build is full each time: an incremental one does not see
# edits to the files that src/My Project/Resources.resx links. The zone is set away from UTC, so
# that a log stamped in local time fails. The tests run one at a time: the first load of the
# translations is not made for two threads at once.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! dpkg -s mono-complete >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete
fi
dotnet build --no-incremental tests/TalroZa.Tests.vbproj
dotnet build --no-incremental example/TalroZa.Example.vbproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
TZ=Europe/Bratislava mono "$runner" tests/bin/Debug/net48/TalroZa.Tests.dll -parallel none
