#!/usr/bin/env bash
# Builds everything and runs each test in a Mono process of its own, since the add-in keeps its
# state in modules, under Xvfb and a Japanese culture, with the registry in a new home each time.
set -eu
cd "$(dirname "$0")/.."
dotnet build example/Example.vbproj -v q -nologo
dotnet build tests/Tests.vbproj -v q -nologo
runner=$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export LANG=ja_JP.UTF-8
passed=0 failed=0
for test in $(grep -ohP '<(Fact|Theory)> Public Sub \K\w+' tests/*.vb); do
    home=$(mktemp -d)
    if HOME=$home xvfb-run -a mono "$runner" tests/bin/Debug/net48/Tests.dll -method "*.$test" -parallel none -noshadow -noappdomain; then
        passed=$((passed + 1))
    else
        failed=$((failed + 1))
    fi
    rm -rf "$home"
done
echo "$passed passed, $failed failed"
[ "$failed" = 0 ]
