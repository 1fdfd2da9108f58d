#!/bin/sh
# Lays out the unit's file system in a folder, puts a program's build where the unit has it and starts
# it under the stand-ins (stubs/). Build first (see README).
#   ./unit.sh 001|002|003 [unit folder, default ./unit]
# 001 goes to \NANDFlash\ac\ (with 002's build beside it as SERVER_1234YF.exe, which boot copies to
# \Server\ and starts), 002 to \Server\, 003 to \SDMemory\. Without a display it runs under Xvfb.
set -e
here=$(cd "$(dirname "$0")" && pwd)
prog=$1
[ -n "$prog" ] || { echo "usage: $0 001|002|003 [unit folder]"; exit 2; }
mkdir -p "${2:-$here/unit}"
root=$(cd "${2:-$here/unit}" && pwd)
out=$here/stubs/out
bin() { ls -d "$here"/$1/src/bin/*/net48 2>/dev/null | head -1; }
mkdir -p "$root/NANDFlash/ac" "$root/SDMemory" "$root/USBDisk" "$root/Server" "$root/Windows" "$root/.ce"
# \Windows holds the system: the stand-in assemblies of the Windows CE framework and other libraries.
for f in "$(bin 001_R1234YFapp)" "$(bin 002_SERVER1234YF)" "$(bin 003_updR1234YF)"; do
  [ -d "$f" ] && for dll in Microsoft.WindowsCE.Forms OwnerDrawnListBox CodeBetter.Json Rebex.Networking; do
    [ -f "$f/$dll.dll" ] && cp "$f/$dll.dll" "$root/Windows/"; done
done
# The shell's launcher, which the application starts when it ends for an update.
cp "$(ls -d "$here"/stubs/launch/bin/*/net48 2>/dev/null | head -1)/launch.exe" "$root/Windows/" 2>/dev/null || true
# The operating system image's version file (its name, date and time), which the programs read.
[ -f "$root/Windows/osversion" ] || cp "$here/001_R1234YFapp/unit/Windows/osversion" "$root/Windows/"
case $prog in
  001) cp -r "$(bin 001_R1234YFapp)"/. "$root/NANDFlash/ac/"
       [ -d "$here/001_R1234YFapp/unit" ] && cp -rn "$here/001_R1234YFapp/unit"/. "$root/"
       cp "$(bin 002_SERVER1234YF)/SERVER_1234YF.exe" "$(bin 002_SERVER1234YF)"/Rebex*.dll "$root/NANDFlash/ac/" 2>/dev/null || true
       exe="$root/NANDFlash/ac/R1234YFapp.exe" ;;
  002) cp -r "$(bin 002_SERVER1234YF)"/. "$root/Server/"
       exe="$root/Server/SERVER_1234YF.exe" ;;
  003) cp -r "$(bin 003_updR1234YF)"/. "$root/SDMemory/"
       # The updater's card: install (i), upgrade (u), backups (r), packages (sw_updates, their OS images in os).
       mkdir -p "$root/SDMemory/i" "$root/SDMemory/u" "$root/SDMemory/r" "$root/SDMemory/sw_updates/os"
       # The OS maker's update kit, which an OS update copies to \Windows\: blank placeholders.
       touch "$root/SDMemory/sysupdsdk.dll" "$root/SDMemory/SysUpdate.Dll"
       exe="$root/SDMemory/updR1234YF.exe" ;;
  *) echo "usage: $0 001|002|003 [unit folder]"; exit 2 ;;
esac
# The registry of the unit's operating system, with the keys it has from the start.
reg="$root/.ce/registry"
mkdir -p "$reg/home/.mono/registry/CurrentUser/controlpanel" "$reg/LocalMachine/comm/fec1/parms/tcpip" \
  "$reg/LocalMachine/software/microsoft/bluetooth/pan"
export UNIT_ROOT="$root" LD_PRELOAD="$out/libunitfs.so" MONO_CONFIG="$out/mono.config" MONO_PATH="$root/Windows" \
  HOME="$reg/home" MONO_REGISTRY_PATH="$reg"
cd "$root"
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 800x600x24" mono "$exe"; fi
exec mono "$exe"
