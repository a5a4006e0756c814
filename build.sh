#!/usr/bin/env bash
# Installs what is missing, builds every project and runs every test under Mono.
# Ends with the line "N passed, N failed".
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

need=""
command -v mono >/dev/null || need="$need mono-complete"
command -v xvfb-run >/dev/null || need="$need xvfb xauth"
command -v gcc >/dev/null || need="$need gcc"
if [ -n "$need" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi

# stand-in for wininet.dll, laid beside the assemblies by the collector client's project
gcc -shared -fPIC -O2 -o stubs/wininet/libwininet.so stubs/wininet/wininet.c

mkdir -p .build
rm -f .build/Security.slnx
dotnet new sln -n Security -o .build >/dev/null
dotnet sln .build/Security.slnx add $(find . -path ./.build -prune -o \( -name '*.csproj' -o -name '*.vbproj' \) -print | grep -v '/obj/' | sort) >/dev/null
dotnet build .build/Security.slnx -c Release -nologo -v q -clp:ErrorsOnly

runner=$(ls -d ~/.nuget/packages/xunit.runner.console/*/tools/net48 | tail -n 1)/xunit.console.exe
tests=$(find . -path '*/bin/Release/*' -name '*.Tests.dll' | sort)
rm -rf .build/results .build/home && mkdir -p .build/results
status=0
i=0
for t in $tests; do
  i=$((i + 1))
  # each test assembly runs from its own folder, so its stand-ins and settings are found beside it,
  # with a new empty HOME, as on a new machine (no Mono key store, no saved user settings)
  mkdir -p .build/home/$i
  (cd "$(dirname "$t")" && HOME="$OLDPWD/.build/home/$i" xvfb-run -a mono "$runner" "$(basename "$t")" -noappdomain -nologo -xml "$OLDPWD/.build/results/$i.xml") || status=1
done
python3 - .build/results/*.xml <<'PY'
import sys, xml.etree.ElementTree as ET
p = f = s = 0
for name in sys.argv[1:]:
    for a in ET.parse(name).getroot().iter('assembly'):
        p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0)); s += int(a.get('skipped', 0))
print(f"{p} passed, {f} failed" + (f", {s} skipped" if s else ""))
sys.exit(1 if f or p == 0 else 0)
PY
exit $status
