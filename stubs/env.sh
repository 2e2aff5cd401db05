#!/bin/bash
# Run environment for the suite's programs under Mono (stand-in for the Windows environment they expect).
# Usage: source stubs/env.sh   — sets the Windows variables to folders under $IXRUN (default ./run) and points
# Mono's file-backed registry there (MONO_REGISTRY_PATH), so a run never touches the machine's own registry.
IXRUN="${IXRUN:-$PWD/run}"
export IXRUN
export MONO_IOMAP=all
export MONO_REGISTRY_PATH="$IXRUN/registry"
export ProgramData="$IXRUN/ProgramData" ALLUSERSPROFILE="$IXRUN/ProgramData"
export TEMP="$IXRUN/Temp" TMP="$IXRUN/Temp"
export windir="$IXRUN/Windows" WinDir="$IXRUN/Windows" SystemRoot="$IXRUN/Windows"
export ProgramFiles="$IXRUN/Program Files"
export LOCALAPPDATA="$IXRUN/LocalAppData" APPDATA="$IXRUN/AppData"
mkdir -p "$MONO_REGISTRY_PATH" "$ProgramData" "$TEMP" "$windir" "$ProgramFiles" "$LOCALAPPDATA" "$APPDATA"
