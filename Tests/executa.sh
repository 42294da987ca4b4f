#!/usr/bin/env bash
# Builds the solution and runs the xunit tests under Mono and Xvfb; ends with one line "N passed, N failed".
set -u
cd "$(dirname "$0")/.."
dotnet build Sped.sln -v q -nologo 2>&1 | grep -E " error |rror\(s\)" | sort -u
runner="$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3" -name xunit.console.exe -path '*net472*' | head -1)"
# Mono reads "c:\X\f.txt" as the relative path c:/X/f.txt (README), and the runner works in the folder of the tests' dll.
T=Tests/bin/Debug/net48; mkdir -p /tmp/sped-testes "$T/c:/Bradeza.Net/SpedFiscal/Log" "$T/c:/Arquivos_SpedCerrado" "$T/c:/Arquivos_FendaNix"
dll="$T/SpedTests.dll"
LANG=pt_BR.UTF-8 LC_ALL=pt_BR.UTF-8 MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24" \
  mono "$runner" "$dll" -noshadow -xml /tmp/sped-testes/resultado.xml "$@" 2>&1 | tee /tmp/sped-testes/saida.txt | grep -vE "^\s+(at |\[)" | tail -60
python3 - <<'PY'
import re, sys
try:
    x = open('/tmp/sped-testes/resultado.xml', encoding='utf-8-sig').read()
    a = re.search(r'<assembly [^>]*', x).group(0)
    n = lambda k: int(re.search(k + r'="(\d+)"', a).group(1))
    print(f"{n('passed')} passed, {n('failed') + n('errors')} failed")
    sys.exit(1 if n('failed') + n('errors') or n('total') == 0 else 0)
except Exception as e:
    print("0 passed, 1 failed"); sys.exit(1)
PY
