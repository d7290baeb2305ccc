#!/bin/bash
# Builds the solution and runs every test under Mono; ends with a line "N passed, N failed".
cd "$(dirname "$0")"
dotnet build Finanzmanager.slnx -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
mkdir -p tests/results
export MONO_IOMAP=all
mono "$runner" tests/CSharp/bin/Finanzmanager.Tests/Finanzmanager.Tests.dll \
     tests/VB/bin/Finanzmanager.Tests.VB/Finanzmanager.Tests.VB.dll -noshadow -noappdomain -xml tests/results/results.xml
status=$?
total=$(grep -o '<assembly [^>]*' tests/results/results.xml | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*' | awk "{s+=\$1} END {print s+0}")
failed=$(grep -o '<assembly [^>]*' tests/results/results.xml | grep -o ' \(failed\|errors\)="[0-9]*"' | grep -o '[0-9]*' | awk "{s+=\$1} END {print s+0}")
echo "${total:-0} passed, ${failed:-0} failed"
[ "$status" -eq 0 ] && [ "${failed:-0}" -eq 0 ]
