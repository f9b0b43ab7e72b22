#!/bin/bash
# Builds every project (the two host stand-ins, and the rest through the test projects) and runs all tests under Mono
# and Xvfb: the add-in's test classes each in a Mono process of their own, since Mono's text layout (pango) can crash
# or hang a process that has shown many forms; a run that ends so gets one more go.
set -eo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
export CI=${CI:-true} # as in CI: the error report (stubs/ExceptionManager.vb) shows no dialog that waits for a user
for p in stubs/Host/VbeHost.vbproj stubs/InstallHost/InstallHost.csproj tests/*/*.vbproj tests/*/*.csproj; do
    dotnet build "$p" -nologo -v q -clp:ErrorsOnly
done
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48*/ | tail -1)xunit.console.exe
log=$(mktemp -d)
set +e
failed=0
run() {
    for try in 1 2; do
        timeout 600 xvfb-run -a mono "$runner" "$@" -noshadow > "$log/last.txt" 2>&1 && break
        [ $try = 1 ] && echo "run again: $*"
    done || failed=1
    grep -v "GLib-WARNING\|Pango-WARNING\|^$" "$log/last.txt" | tee -a "$log/all.txt"
}
run tests/Licensing3.Tests/bin/Debug/net48/Licensing3.Tests.dll tests/SetupCustomAction.Tests/bin/Debug/net48/SetupCustomAction.Tests.dll
for class in $(grep -ho "^Public Class [A-Za-z]*" tests/welsatec.Tests/*.vb | awk '{print $3}'); do
    run tests/welsatec.Tests/bin/Debug/net48/welsatec.Tests.dll -class "welsatec.Tests.$class"
done
awk '/ Total: /{gsub(",","");for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1);if($i=="Errors:")e+=$(i+1);if($i=="Failed:")f+=$(i+1);if($i=="Skipped:")s+=$(i+1)}}
     END{printf "%d passed, %d failed, %d skipped\n", t-e-f-s, f+e, s}' "$log/all.txt"
exit $failed
