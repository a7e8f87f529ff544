#!/bin/bash
# Starts one part's window as a user would: start.sh <1|2> [MitNr Cal_ID]
# The host folder (PN_HOST, default ~/PN) is laid out as on a user's PC: Handwerk/hw2000.ini (the
# sample setup/hw2000.ini when the folder is new), Handwerk/GoogleCalendar<part>/GoogleCalendar.exe
# and Temp/ beside Handwerk.
set -e
root="$(cd "$(dirname "$0")" && pwd)"
part="$1"; shift
src="$root/00${part}_GoogleCalendar/src"
[ -d "$src" ] || { echo "usage: start.sh <1|2> [MitNr Cal_ID]" >&2; exit 2; }
host="${PN_HOST:-$HOME/PN}"
[ -f "$src/bin/Debug/net48/GoogleCalendar.exe" ] || dotnet build "$src" -v q -nologo >&2
[ -d "$host/Handwerk" ] || { mkdir -p "$host/Handwerk"; cp "$root/setup/hw2000.ini" "$host/Handwerk/"; }
mkdir -p "$host/Handwerk/GoogleCalendar$part" "$host/Temp"
cp -r "$src/bin/Debug/net48/." "$host/Handwerk/GoogleCalendar$part/"
# What the MySQL connector's installer leaves in the registry (Mono keeps LocalMachine as files).
key="/etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion/uninstall/mysql connector net 8.0.31"
if [ ! -f "$key/values.xml" ] && mkdir -p "$key" 2>/dev/null; then
  printf '<values>\n<value name="DisplayName"\ntype="string">MySQL Connector Net 8.0.31</value>\n</values>\n' > "$key/values.$$"
  mv "$key/values.$$" "$key/values.xml"
fi
export PATH="$root/stubs:$PATH" MONO_IOMAP=all MONO_MANAGED_WATCHER=1
cd "$host/Handwerk/GoogleCalendar$part"
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" mono GoogleCalendar.exe "$@"
fi
exec mono GoogleCalendar.exe "$@"
