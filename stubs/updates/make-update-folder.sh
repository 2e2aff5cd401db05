#!/bin/bash
# Stand-in for the update server's content (008_FenraNix's {server}): writes an update folder, usable as the folder
# form of DORDALIOTest\FenraNix "ServerLocation" (or served by stubs/WebServer), and the installed side it updates.
# Usage: make-update-folder.sh SERVER_DIR INSTALL_DIR [FENRANIX_BUILD_DIR]
#  SERVER_DIR: GARRIRA_Resources.xml (ResourceVersion 2.0.0.0; ToolC 2.0 whose cab was altered after signing, ToolA
#    2.0 newer, ToolB 1.0 as installed), the resource cabs, Translations/de-DE and en-US, GARRIRA_Config.cab,
#    GARRIRA_Warranty.xml + HPWSD.cab, Disc/GARRIRA_Disc.xml + Disc/Privacy.cab; with FENRANIX_BUILD_DIR also a
#    FenraNix.cab (self-update) holding FenraNix/FenraNix.exe of that build (the framework assemblies it uses are
#    shared: the GAC on Windows, MONO_PATH=FENRANIX_BUILD_DIR here).
#  INSTALL_DIR: Resources/GARRIRA_Resources.xml (ToolA 1.0, ToolB 1.0), Warranty/.
# The ".cab" files are zip archives (unpacked by unzip.exe) behind a small PE stub, Authenticode-signed with the test
# signer of stubs/certs ("CN=MellaDor Test Signer"); trust its root with `certmgr -add -c Trust stubs/certs/TestRoot.cer`.
set -e
server="$1"; install="$2"; build="$3"; certs="$(cd "$(dirname "$0")/../certs" && pwd)"
work="$(mktemp -d)"; trap 'rm -rf "$work"' EXIT
echo 'class S{static void Main(){}}' > "$work/s.cs"; mcs -out:"$work/stub.exe" "$work/s.cs" >/dev/null
cab() { # cab OUT.cab DIR: signed cab of DIR's content
  rm -f "$work/p.zip"; (cd "$2" && zip -qr "$work/p.zip" .)
  cat "$work/stub.exe" "$work/p.zip" > "$1"; zip -qA "$1"
  head -c $(( (8 - $(stat -c %s "$1") % 8) % 8 )) /dev/zero >> "$1"
  signcode -spc "$certs/TestSigner.spc" -v "$certs/TestSigner.pvk" "$1" >/dev/null; rm -f "$1.bak"
}
content() { rm -rf "$work/c"; mkdir -p "$work/c/$(dirname "$1")"; echo "$2" > "$work/c/$1"; }
mkdir -p "$server/Translations/de-DE" "$server/Translations/en-US" "$server/Disc" "$install/Resources" "$install/Warranty"
cat > "$server/GARRIRA_Resources.xml" <<XML
<GARRIRA_Resources><ResourceVersion>2.0.0.0</ResourceVersion>
  $([ -n "$build" ] && echo '<Resource><Name>FenraNix</Name><Version>7.3.0.0</Version></Resource>')
  <Resource DepKill="ToolC.exe"><Name>ToolC</Name><Version>2.0.0.0</Version></Resource>
  <Resource><Name>ToolA</Name><Version>2.0.0.0</Version></Resource>
  <Resource><Name>ToolB</Name><Version>1.0.0.0</Version></Resource>
</GARRIRA_Resources>
XML
for t in ToolA ToolB ToolC; do content "$t/$t.txt" "$t 2.0"; cab "$server/$t.cab" "$work/c"; done
printf 'X' | dd of="$server/ToolC.cab" bs=1 seek=80 conv=notrunc status=none   # altered after signing
# Mono's registry gives UI language key names in lower case and Linux file names are case-sensitive (a Windows
# share is not): lower-case links stand for the same translations.
for l in de-DE en-US; do content "strings_$l.txt" "$l"; cab "$server/Translations/$l/localize_$l.cab" "$work/c"
  ln -sfn "$l" "$server/Translations/${l,,}"; ln -sf "localize_$l.cab" "$server/Translations/$l/localize_${l,,}.cab"; done
content GARRIRA_Config.xml '<GARRIRA_Config><Troubleshoot /><Maintain><Tuneup><Resources /></Tuneup></Maintain></GARRIRA_Config>'
cab "$server/GARRIRA_Config.cab" "$work/c"
echo '<Warranty><GARRIRA_Warranty><WarrantyVersion>2.0.0.0</WarrantyVersion></GARRIRA_Warranty></Warranty>' > "$server/GARRIRA_Warranty.xml"
content HPWSD.exe "warranty tool 2.0"; cab "$server/HPWSD.cab" "$work/c"
echo '<GARRIRA_Disc><DiscVersion>2.0.0.0</DiscVersion><Resource><Name>Privacy</Name><Version>2.0.0.0</Version></Resource></GARRIRA_Disc>' > "$server/Disc/GARRIRA_Disc.xml"
content Privacy.txt "privacy 2.0"; cab "$server/Disc/Privacy.cab" "$work/c"
if [ -n "$build" ]; then rm -rf "$work/c"; mkdir -p "$work/c/FenraNix"; cp "$build/FenraNix.exe" "$work/c/FenraNix/"; cab "$server/FenraNix.cab" "$work/c"; fi
cat > "$install/Resources/GARRIRA_Resources.xml" <<XML
<GARRIRA_Resources><ResourceVersion>1.0.0.0</ResourceVersion>
  <Resource><Name>ToolA</Name><Version>1.0.0.0</Version></Resource><Resource><Name>ToolB</Name><Version>1.0.0.0</Version></Resource>
</GARRIRA_Resources>
XML
