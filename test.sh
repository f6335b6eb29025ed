#!/bin/bash
# Builds the stand-ins, every part and its tests, then runs the tests under a virtual display.
set -eo pipefail
cd "$(dirname "$0")"
TESTS="001_AutoprintSample/tests/AutoprintSample.Tests.csproj 004_AutoprintSample/tests/AutoprintSampleVB.Tests.vbproj 005_MultiThreadedBachConverter/tests/MultiThreadedBachConverter.Tests.csproj 002_AutoPrintService/tests/AutoPrintService.Tests.csproj 006_AutoPrintService/tests/AutoPrintMultiThreadedService.Tests.csproj 003_BiPrintEmail/tests/BiPrintEmail.Tests.csproj"
for p in $TESTS; do dotnet build "$p" -c Release -nologo -v q; done
runner="$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"

work=$(mktemp -d)
export HOME="$work/home" XDG_CONFIG_HOME="$work/home/.config" MONO_IOMAP=all BLACKICE_PRINTERS="$work/printers"
mkdir -p "$HOME"
stubs/setup-printers.sh
status=0
for p in $TESTS; do
    name=$(basename "$p"); dll="$(dirname "$p")/bin/Release/net48/${name%.*}.dll"
    xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" "$dll" -noshadow -parallel none | tee -a "$work/out.txt" || status=1
done
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$work/out.txt" |
    awk '{t+=$1; f+=$2+$3; s+=$4} END {print t-f-s " passed, " f+0 " failed, " s+0 " skipped"}'
exit $status
