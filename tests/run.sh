#!/usr/bin/env bash
# Compila el programa y las pruebas, y las corre con xunit bajo Mono en una pantalla virtual.
# Última línea: "N passed, N failed".
set -o pipefail
cd "$(dirname "$0")/.."
dotnet build tests/JalnoLinTests.vbproj -c Release -nologo -v q || exit 1
export MONO_IOMAP=all
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xml="$(mktemp --suffix=.xml)"
xvfb-run -a -s "-screen 0 1600x1000x24" mono "$runner" tests/bin/Release/net48/JalnoLinTests.dll -noshadow -noappdomain -xml "$xml" "$@"
# El resultado se lee del XML: Mono puede caerse al finalizar objetos de WinForms cuando termina el proceso.
python3 - "$xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly')
    fallas = int(a.get('failed')) + int(a.get('errors', 0))
    print(f"{a.get('passed')} passed, {fallas} failed")
    sys.exit(1 if fallas or int(a.get('total')) == 0 else 0)
except Exception as e:
    print("0 passed, 1 failed")
    sys.exit(1)
PY
