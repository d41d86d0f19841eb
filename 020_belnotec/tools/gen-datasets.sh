#!/bin/sh
# Regenerates the typed DataSet code of this part from its schemas:
#   src/<Name>.xsd --(Mono's xsd /d /l:VB)--> <Name>.vb --(dsgen.py)--> src/<Name>.Generated.vb
# dsgen.py makes the tables inherit AutoDataTable(Of XRow), drops what the hand-kept
# src/<Name>*.Designer.vb fragments already define and leaves out members nothing calls.
# Needs mono-complete (xsd) and python3.
set -e
cd "$(dirname "$0")/../src"
tmp=$(mktemp -d)
for name in MainServerDataSet MainAdministratorDataSet WebServerDataSet; do
    xsd "$name.xsd" /d /l:VB /o:"$tmp" >/dev/null
    python3 ../tools/dsgen.py "$tmp/$name.vb" "$name.Generated.vb" $(ls $name.Designer.vb $name.*.Designer.vb 2>/dev/null)
done
rm -rf "$tmp"
