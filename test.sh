#!/bin/bash
# Builds the program and its tests, then runs the tests under Mono inside Xvfb (xunit's console runner).
set -eo pipefail
cd "$(dirname "$0")"
dotnet build tests/ADP600.Tests/ADP600.Tests.vbproj
for p in stubs/RFMRefractometer stubs/NetworkPrinter; do dotnet build $p; done
mkdir -p ~/.mono/registry && cp -rn src/Registry/. ~/.mono/registry/
export MONO_IOMAP=all MONO_REGISTRY_PATH=~/.mono/registry LANG=en_GB.UTF-8
# The screens are laid out for Tahoma: fonts.conf draws it in Liberation Sans, of close metrics.
export FONTCONFIG_FILE="$PWD/fonts.conf"
# This machine's settings (see README): the instrument's own address and the CSV broadcast stay on loopback.
export ADP600_IPADDRESS=${ADP600_IPADDRESS:-127.0.0.1} ADP600_CSVADDRESS=${ADP600_CSVADDRESS:-127.0.0.1}
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
set +e
run="xvfb-run -a -s '-screen 0 480x800x24' mono $runner tests/ADP600.Tests/bin/Debug/net48/ADP600.Tests.dll -noshadow -xml /tmp/adp600-tests.xml"
# The tests start from an empty data folder. Where private mount and network namespaces can be had,
# /SDMemory is a fresh tmpfs there and the loopback (the remote-command port 23, the printer) is the
# run's own, so the machine's /SDMemory and ports are left alone; elsewhere the tests empty /SDMemory.
mkdir -p /SDMemory
if unshare -mn true 2>/dev/null; then
  unshare -mn sh -c "ip link set lo up && mount -t tmpfs tmpfs /SDMemory && $run" | tee /tmp/adp600-tests.log
else
  sh -c "$run" | tee /tmp/adp600-tests.log
fi
rc=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse('/tmp/adp600-tests.xml').getroot().find('assembly')
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $rc
