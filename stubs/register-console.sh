#!/usr/bin/env bash
# Registers the stand-in AutoCAD console the way an AutoCAD install does, in Mono's registry:
# HKLM\SOFTWARE\Autodesk\AutoCAD\R24.0\ACAD-4101:409, value AcadLocation = the folder that holds
# accoreconsole.exe (by default the stand-in's build output in this checkout).
# Mono opens keys by their lower-case names but lists the folder names as they are on disk, so an
# upper-case link stands beside each lower-case folder for code that matches names with case.
set -e
location=${1:-$(cd "$(dirname "$0")" && pwd)/AutoCAD/bin/Debug/net48}
reg=/etc/mono/registry/LocalMachine/software/autodesk/autocad
mkdir -p "$reg/r24.0/acad-4101:409"
ln -sfn r24.0 "$reg/R24.0"
ln -sfn acad-4101:409 "$reg/r24.0/ACAD-4101:409"
cat > "$reg/r24.0/acad-4101:409/values.xml" <<XML
<values><value name="AcadLocation" type="string">$location</value></values>
XML
echo "Stand-in AutoCAD console registered at $location"
