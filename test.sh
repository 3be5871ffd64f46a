#!/usr/bin/env bash
# Builds every part and runs every test under Mono (forms under Xvfb).
# ./test.sh             the whole solution and all test projects
# ./test.sh NAME...     only tests/NAME (e.g. ./test.sh GoMailReport.Tests)
set -u
cd "$(dirname "$0")"
# One X server for the whole run; -noreset keeps it from dropping a client that connects
# while it resets after the last one left.
[ -n "${TEST_SH_XVFB:-}" ] || TEST_SH_XVFB=1 exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" "$0" "$@"
export MONO_IOMAP=all
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$(mktemp -d)/registry}"
export MONO_EVENTLOG_TYPE="${MONO_EVENTLOG_TYPE:-local:$(mktemp -d)}"
if [ $# -eq 0 ]; then
  mapfile -t projects < <(grep -o 'tests/[^/"]*\.Tests' Plus.slnx)
  dotnet build Plus.slnx -v q -nologo || exit 1
else
  projects=("${@/#/tests/}")
  for p in "${projects[@]}"; do dotnet build "$p" -v q -nologo || exit 1; done
fi
runner=$(dirname "$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)")
results=$(mktemp -d)
# -noappdomain: the tests run in the runner's own domain, so none is unloaded at the end (unloading
# aborted the timer threads, and on a busy machine the runner could then spin for ever). The runner
# is copied beside the tests, so that the entry assembly's folder (My.Application.Info.DirectoryPath)
# is theirs, as a program's own folder is when it runs.
for p in "${projects[@]}"; do
  name=$(basename "$p")
  cp "$runner"/xunit.console.exe* "$runner"/xunit.runner.*.dll "$p/bin/Debug/net48/"
  mono "$p/bin/Debug/net48/xunit.console.exe" "$p/bin/Debug/net48/$name.dll" \
    -parallel none -noshadow -noappdomain -xml "$results/$name.xml"
done
python3 - "$results" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
passed = failed = skipped = 0
for f in glob.glob(sys.argv[1] + "/*.xml"):
    for a in ET.parse(f).getroot().iter("assembly"):
        passed += int(a.get("passed", 0)); failed += int(a.get("failed", 0)) + int(a.get("errors", 0)); skipped += int(a.get("skipped", 0))
print(f"{passed} passed, {failed} failed, {skipped} skipped")
sys.exit(1 if failed or passed == 0 else 0)
PY
