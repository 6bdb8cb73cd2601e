#!/usr/bin/env bash
# Builds every part and runs all tests under Mono inside Xvfb (README, "Build and test").
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Mivolor.slnx -nologo -v q
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
# Mono's registry (HKCU under HOME, HKLM under MONO_REGISTRY_PATH) lives in a temporary folder.
tmp=$(mktemp -d)
export HOME=$tmp MONO_REGISTRY_PATH=$tmp/machine MONO_IOMAP=all
status=0
for dll in bin/*Tests*/*Tests*.dll; do
    name=$(basename "$dll" .dll)
    [ "$(basename "$(dirname "$dll")")" = "$name" ] || continue
    xvfb-run -a mono "$runner" "$dll" -parallel none -noshadow -xml "$tmp/$name.xml" || status=1
done
python3 - "$tmp" <<'PY'
import glob, sys, xml.etree.ElementTree as ET
p = f = 0
for x in glob.glob(sys.argv[1] + "/*.xml"):
    for a in ET.parse(x).getroot().iter("assembly"):
        p += int(a.get("passed")); f += int(a.get("failed")) + int(a.get("errors", 0))
print(f"{p} passed, {f} failed")
PY
exit $status
