#!/bin/bash
# Builds Servis and its stand-ins, then "test" runs the tests and "start" starts the program,
# both under Xvfb with the stand-ins of stubs/ (README lists them). They run in a network
# namespace of their own, where only 127.0.0.1 exists and this computer's name resolves to it.
set -e
kip=$1; shift
kok=$(cd "$(dirname "$0")/.." && pwd)
if [ -z "$SERVIS_AG" ]; then
    if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v unar >/dev/null; then
        apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb xauth unar >/dev/null
    fi
    for p in stubs/SqlServer stubs/UpdateServer tests/servis.Tests; do  # the tests build src too
        dotnet build -v q -nologo "$kok/$p" | grep -E " error |rror\(s\)" | sort -u
    done
    # WinRAR stand-in in Mono's registry.
    kayit=/etc/mono/registry/ClassesRoot/winrar/shell/open/command
    mkdir -p $kayit
    echo "<values><value name=\"\" type=\"string\">&quot;$kok/stubs/bin/winrar&quot; &quot;%1&quot;</value></values>" > $kayit/values.xml
    SERVIS_AG=1 exec unshare -n "$0" "$kip" "$@"
fi
ip link set lo up
export PATH="$kok/stubs/bin:$PATH" MONO_IOMAP=all
dotnet "$kok/stubs/UpdateServer/bin/Debug/net10.0/UpdateServer.dll" 8070 "$kok/stubs/updates" > /dev/null &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
# SQL Server stand-in with the sample databases, fresh in a new data folder at each start.
d="$kok/stubs/db"
export SERVIS_SQLSERVER="$kok/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port 1433 --data $(mktemp -d)
 --db ERP=$d/schema.sql,$d/erp.sql --db POS=$d/schema.sql,$d/erp.sql
 --db ESKI=$d/schema.sql,$d/eski.sql --db YENI=$d/schema.sql,$d/yeni.sql"
cikti="$kok/src/bin/Debug/net48"
[ "$kip" = start ] || cikti="$kok/tests/servis.Tests/bin/Debug/net48"
# The ERP's and the POS's config files beside the program, naming this computer, and the POS
# program's stand-in (what +Pos / -Pos compile): a copy of servis.exe, any .NET executable serves.
for f in Erp12 P_POS; do sed "s/COMPUTERNAME/$(hostname)/" "$kok/stubs/$f.exe.config" > "$cikti/$f.exe.config"; done
cp "$cikti/servis.exe" "$cikti/P_POS.exe"
cd "$cikti"
if [ "$kip" = start ]; then
    coproc dotnet $SERVIS_SQLSERVER
    grep -m1 READY <&"${COPROC[0]}"
    xvfb-run -a -s "-screen 0 1600x1000x24" mono servis.exe
else
    set -o pipefail
    xvfb-run -a -s "-screen 0 1600x1000x24" mono xunit.console.exe servis.Tests.dll -noappdomain -parallel none "$@" | tee xunit.log || rc=$?
    sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/echo "$((\1-\2-\3-\4)) passed, $((\2+\3)) failed, \4 skipped"/p' xunit.log | bash
    exit ${rc:-0}
fi
