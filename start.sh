#!/usr/bin/env bash
# Starts apiExcel or apiWord under Mono with the Windows-like environment they expect:
#   ./start.sh dorsaNex <command line>      (apiExcel)
#   ./start.sh jalveRia <command line>      (apiWord)
# appdata, TEMP/temp, username and computername keep their values when already set. Under Xvfb
# when no display is open. Build first with tests/run.sh.
set -e
root=$(cd "$(dirname "$0")" && pwd)
prog=$1
shift
case $prog in
  dorsaNex) dir=002_dorsaNex ;;
  jalveRia) dir=001_jalveRia ;;
  *) echo "usage: $0 dorsaNex|jalveRia <command line>" >&2; exit 2 ;;
esac
export MONO_IOMAP=all
export appdata=${appdata:-$HOME/AppData/Roaming}
export TEMP=${TEMP:-$HOME/AppData/Local/Temp}
export temp=$TEMP
export username=${username:-$(id -un)}
export computername=${computername:-$(hostname)}
export COMPUTERNAME=$computername
export PATH=$root/stubs/bin:$PATH
# Windows folder names ignore case: one drarotix folder, also reached as DRAROTIX.
mkdir -p "$appdata/drarotix" "$TEMP"
[ -e "$appdata/DRAROTIX" ] || ln -s drarotix "$appdata/DRAROTIX"
# GDI+ under Mono saves a bitmap to "<TEMP>\sample2.png" literally, a file beside TEMP: link that
# name into TEMP, where the program then reads it.
temp_link="${TEMP%/}\\sample2.png"
[ -e "$temp_link" ] || ln -sf "$(basename "$TEMP")/sample2.png" "$temp_link"
exe=$root/$dir/src/bin/Release/net48/$prog.exe
# The printer-list stand-in (libcups.so.2) lies next to the exe; the printers are those in $PRINTERS.
export LD_LIBRARY_PATH=$(dirname "$exe")${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}
# The exe path has no backslash, so GetSoloFile keeps it whole and the About box writes its text
# to <TEMP>\<whole exe path>_about_drarotix.txt: make that folder.
mkdir -p "$TEMP$(dirname "$exe")"
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a -s "-screen 0 1024x768x24 -noreset" mono "$exe" "$@"
fi
exec mono "$exe" "$@"
