#!/usr/bin/env bash
# Builds everything and runs the tests under Mono, starting and ending what they need: a printer queue
# (CUPS with cups-pdf), Xvfb, a throwaway Kerberos realm and the SQL Server stand-in.
set -euo pipefail
cd "$(dirname "$0")/.."
top=$PWD
for p in src/DosArabicText2Prn.vbproj psetxml/PSetXML.vbproj stubs/SqlServer/SqlServer.vbproj example/Example.vbproj tests/Tests.vbproj; do
  dotnet build -nologo -v q -clp:ErrorsOnly "$p"
done
work=$(mktemp -d)
pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; [ -e "$work/krb/kdc.pid" ] && kill "$(cat "$work/krb/kdc.pid")" 2>/dev/null || true; }
trap stop EXIT

if ! lpstat -r 2>/dev/null | grep -q "is running"; then
  cupsd
  for _ in $(seq 50); do lpstat -r 2>/dev/null | grep -q "is running" && break; sleep 0.2; done
fi
lpstat -d 2>/dev/null | grep -q destination: || { lpadmin -p PDF -E -v cups-pdf:/ -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd 2>/dev/null; lpadmin -d PDF; }

display=:$((100 + RANDOM % 400))
Xvfb "$display" -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 & pids+=($!)
eval "$(sh stubs/SqlServer/krb5-realm.sh "$work/krb" 1433)"
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe --data "$work/data" > "$work/sql.log" 2>&1 & pids+=($!)
for _ in $(seq 50); do grep -q listening "$work/sql.log" && break; sleep 0.2; done

runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
cd "$work"
rc=0
DISPLAY=$display MONO_IOMAP=all mono "$runner" "$top/tests/bin/Debug/net48/Tests.dll" -noappdomain -parallel none -xml results.xml || rc=$?
python3 -c "import sys,xml.etree.ElementTree as E; a=E.parse(sys.argv[1]).getroot().find('assembly'); print(f\"{a.get('passed')} passed, {int(a.get('failed'))+int(a.get('errors'))} failed, {a.get('skipped')} skipped\")" results.xml
exit $rc
