#!/bin/bash
# Run environment for the suite's programs under Mono (stand-in for the Windows environment they expect).
# Usage: source stubs/env.sh   — sets the Windows variables to folders under $IXRUN (default ./run) and points
# Mono's file-backed registry there (MONO_REGISTRY_PATH), so a run never touches the machine's own registry.
IXRUN="${IXRUN:-$PWD/run}"
export IXRUN
export MONO_IOMAP=all
# Mono's inotify FileSystemWatcher ignores MONO_IOMAP (a "\"-ended folder never fires); the managed one follows it.
export MONO_MANAGED_WATCHER=1
export MONO_REGISTRY_PATH="$IXRUN/registry"
export ProgramData="$IXRUN/ProgramData" ALLUSERSPROFILE="$IXRUN/ProgramData"
export TEMP="$IXRUN/Temp" TMP="$IXRUN/Temp"
export windir="$IXRUN/Windows" WinDir="$IXRUN/Windows" SystemRoot="$IXRUN/Windows"
export ProgramFiles="$IXRUN/Program Files"
export LOCALAPPDATA="$IXRUN/LocalAppData" APPDATA="$IXRUN/AppData"
mkdir -p "$MONO_REGISTRY_PATH" "$ProgramData" "$TEMP" "$windir" "$ProgramFiles" "$LOCALAPPDATA" "$APPDATA"
# Windows names are case-blind; the code also asks for these spellings.
export temp="$TEMP" programdata="$ProgramData" programfiles="$ProgramFiles" PROGRAMFILES="$ProgramFiles" localAppdata="$LOCALAPPDATA" systemroot="$SystemRoot"
# Mono takes LocalApplicationData from XDG_DATA_HOME.
export XDG_DATA_HOME="$LOCALAPPDATA"
# Stand-ins: the WMI machine description (stubs/System.Management reads IXVEVO_WMI) and registry seeds: with
# arguments, `source stubs/env.sh <Program>…` applies stubs/seeds/<Program>.reg to Mono's registry (stubs/RegSeed).
IXSTUBS="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
export IXVEVO_WMI="${IXVEVO_WMI:-$IXSTUBS/machine.xml}"
# The msiexec and schtasks stand-ins (stubs/msiexec, stubs/schtasks) where the code starts them: %windir%\system32.
mkdir -p "$windir/system32"
[ "$windir/system32/msiexec.exe" -nt "$IXSTUBS/msiexec/msiexec.cs" ] || mcs -out:"$windir/system32/msiexec.exe" "$IXSTUBS/msiexec/msiexec.cs"
[ "$windir/system32/schtasks.exe" -nt "$IXSTUBS/schtasks/schtasks.cs" ] && [ "$windir/system32/schtasks.exe" -nt "$IXSTUBS/TaskScheduler/TaskScheduler.cs" ] || mcs -r:System.Xml.Linq -out:"$windir/system32/schtasks.exe" "$IXSTUBS/schtasks/schtasks.cs" "$IXSTUBS/TaskScheduler/TaskScheduler.cs"
# 010 starts it as %windir%\System32\schtasks (the case and the missing .exe matter here) and as SCHTASKS.exe (stubs/bin).
[ -e "$windir/System32" ] || ln -s system32 "$windir/System32"; ln -sf schtasks.exe "$windir/system32/schtasks"
# Stand-in Windows programs started by bare name (stubs/bin: ixbrowser.exe, taskkill.exe) are found through PATH.
case ":$PATH:" in *":$IXSTUBS/bin:"*) ;; *) export PATH="$IXSTUBS/bin:$PATH" ;; esac
# The shell's link object behind ole32 (stubs/ShellLink, for the CShellLink classes): built once into $IXRUN/tools,
# where Mono's COM interop finds libole32.so through LD_LIBRARY_PATH.
mkdir -p "$IXRUN/tools"
[ "$IXRUN/tools/libole32.so" -nt "$IXSTUBS/ShellLink/ole32.c" ] || gcc -shared -fPIC -o "$IXRUN/tools/libole32.so" "$IXSTUBS/ShellLink/ole32.c"
case ":${LD_LIBRARY_PATH:-}:" in *":$IXRUN/tools:"*) ;; *) export LD_LIBRARY_PATH="$IXRUN/tools${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" ;; esac
export IXSTUBS
if [ $# -gt 0 ]; then
  [ "$IXRUN/tools/regseed.exe" -nt "$IXSTUBS/RegSeed/RegSeed.cs" ] || mcs -out:"$IXRUN/tools/regseed.exe" "$IXSTUBS/RegSeed/RegSeed.cs"
  for ixseed in "$@"; do mono "$IXRUN/tools/regseed.exe" "$IXSTUBS/seeds/$ixseed.reg" || echo "env.sh: seed $ixseed not applied" >&2; done
fi
