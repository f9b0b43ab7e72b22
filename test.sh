#!/bin/bash
# Builds every project (through the test projects that reference them) and runs all tests under Mono and Xvfb.
set -eo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
for p in stubs/Host/VbeHost.vbproj stubs/InstallHost/InstallHost.csproj; do dotnet build "$p" -nologo -v q -clp:ErrorsOnly; done
projects=$(ls tests/*/*.vbproj tests/*/*.csproj)
for p in $projects; do dotnet build "$p" -nologo -v q -clp:ErrorsOnly; done
dlls=$(for p in $projects; do n=$(basename "${p%.*}"); echo "$(dirname "$p")/bin/Debug/net48/$n.dll"; done)
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48*/ | tail -1)
set +e
timeout 1800 xvfb-run -a mono "$runner/xunit.console.exe" $dlls -noshadow | tee /tmp/xunit-out.txt
rc=${PIPESTATUS[0]}
awk '/Total: /{gsub(",","");for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1);if($i=="Errors:")e+=$(i+1);if($i=="Failed:")f+=$(i+1);if($i=="Skipped:")s+=$(i+1)}}
     END{printf "%d passed, %d failed, %d skipped\n", t-e-f-s, f+e, s}' /tmp/xunit-out.txt
exit $rc
