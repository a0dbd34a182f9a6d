#!/bin/bash
# Starts ADP600 on this machine: builds it if needed, seeds Mono's registry with the Windows CE keys
# the instrument's host provides (src/Registry), then runs the program under Mono.
# ./run.sh --headless runs it inside Xvfb, under a small window manager that shows every screen
# full-size at the top left as the instrument does (screenshots: import -window root -display ...).
set -e
cd "$(dirname "$0")"
exe=src/bin/Debug/net48/ADP600.exe
[ -f "$exe" ] || dotnet build src/ADP600.vbproj
mkdir -p ~/.mono/registry && cp -rn src/Registry/. ~/.mono/registry/
export MONO_IOMAP=all MONO_REGISTRY_PATH=~/.mono/registry LANG=en_GB.UTF-8
# The screens are laid out for Tahoma: fonts.conf draws it in Liberation Sans, of close metrics.
export FONTCONFIG_FILE="$PWD/fonts.conf"
# This machine's settings (see README): the instrument's own address and the CSV broadcast stay on loopback.
export ADP600_IPADDRESS=${ADP600_IPADDRESS:-127.0.0.1} ADP600_CSVADDRESS=${ADP600_CSVADDRESS:-127.0.0.1}
if [ "$1" = "--headless" ]; then
  exec xvfb-run -a -s "-screen 0 480x800x24" sh -c "matchbox-window-manager -use_titlebar no & exec mono $exe"
else
  exec mono "$exe"
fi
