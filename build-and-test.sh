#!/usr/bin/env bash
# Builds every project of the solution into out/ and runs every test project under Mono (with Xvfb for WinForms).
# Prints one line "N passed, N failed"; exits non-zero when the build or a test fails.
cd "$(dirname "$0")"
if [ -z "${DISPLAY:-}" ] && command -v xvfb-run >/dev/null; then exec xvfb-run -a bash "$0" "$@"; fi
export MONO_IOMAP=all
dotnet build All.sln -nologo -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
passed=0; failed=0
for proj in $(dotnet sln All.sln list | grep "^tests/"); do
  dll="out/tests/$(basename "${proj%.*}").dll"
  xml="out/tests/$(basename "$dll" .dll).xml"
  rm -f "$xml"
  (cd out/tests && timeout 900 mono "$runner" "$(basename "$dll")" -nologo -noshadow -xml "$(basename "$xml")")
  if [ -f "$xml" ]; then
    read p f < <(python3 -c "import sys,xml.etree.ElementTree as E; a=E.parse(sys.argv[1]).getroot().find('assembly'); print(a.get('passed'), int(a.get('failed'))+int(a.get('errors','0')))" "$xml")
  else
    p=0; f=1; echo "no results from $dll"
  fi
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
