#!/usr/bin/env bash
# Privarex UI: build, test and start. usage: ./run.sh test | app | probe   (see README.md)
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')

build() { dotnet build "$1" -c Release -v q -nologo; }

# Starts a window program under Xvfb where no display is set.
with_display() {
  if [ -n "${DISPLAY:-}" ]; then "$@"; else xvfb-run -a -s "-screen 0 1280x800x24" "$@"; fi
}

case "${1:-test}" in
  test)
    build tests/PrivarexUI.Tests.vbproj
    build Privarex.UI.MinimalConsumerApp/PrivarexUIMinimalConsumerApp.csproj
    build PrivarexUIPackedConsumerProbe/PrivarexUIPackedConsumerProbe.csproj
    (cd tests/bin/Release/net48 && with_display mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" PrivarexUI.Tests.dll)
    ;;
  app)
    build Privarex.UI.MinimalConsumerApp/PrivarexUIMinimalConsumerApp.csproj
    with_display mono Privarex.UI.MinimalConsumerApp/bin/Release/net48/PrivarexUIMinimalConsumerApp.exe
    ;;
  probe)
    build PrivarexUIPackedConsumerProbe/PrivarexUIPackedConsumerProbe.csproj
    mono PrivarexUIPackedConsumerProbe/bin/Release/net48/PrivarexUIPackedConsumerProbe.exe
    ;;
  *) echo "usage: ./run.sh test | app | probe" >&2; exit 2 ;;
esac
