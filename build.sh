#!/usr/bin/env bash
# Builds every part and the stand-ins in stubs/, then runs every test (see README.md).
# Needs mono, gcc and the .NET SDK; the Windows Forms tests need a DISPLAY (Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

# the native stand-ins
gcc -shared -fPIC -O2 -o stubs/filechck/libfilechck.so stubs/filechck/filechck.c
gcc -shared -fPIC -O2 -o stubs/hydra/libhydra.so stubs/hydra/*.c -lm
gcc -shared -fPIC -O2 -o stubs/kernel32/libkernel32.so stubs/kernel32/kernel32.c

# every part, its stand-ins and its tests
for project in 001_ControlActivation/tests stubs/LiveCA 002_PluralEyesVegas9/tests 003_PluralEyesEdius/src; do
  dotnet build "$project" -nologo -v q
done

runner=$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
# the activation web service's stand-in for 001's tests, on the port that 001's app.config names
mono stubs/LiveCA/bin/Debug/net48/LiveCA.exe 8731 >/dev/null &
liveca=$!
trap 'kill $liveca' EXIT
for i in $(seq 50); do (: </dev/tcp/127.0.0.1/8731) 2>/dev/null && break; sleep 0.2; done
status=0
for tests in 001_ControlActivation/tests/bin/Debug/net48/ControlActivation.Tests.dll \
             002_PluralEyesVegas9/tests/bin/Debug/net48/PluralEyesVegas9.Tests.dll; do
  mono "$runner" "$tests" -parallel none -noshadow || status=1
done
exit $status
