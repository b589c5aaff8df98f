#!/usr/bin/env bash
# Builds everything, starts the site and its stand-ins (scripts/start.sh), runs every test project,
# stops what it started, and prints the closing line "N passed, N failed".
ROOT=$(cd "$(dirname "$0")/.." && pwd)
cd "$ROOT"
export MONO_IOMAP=all
dotnet build 002_WeChatCore/src/WeChat.Core.csproj -nologo -v q || exit 1
dotnet run --project 002_WeChatCore/example || exit 1
dotnet build 001_WeChat/src/VALVAVEX/Example -nologo -v q || exit 1
mono 001_WeChat/src/VALVAVEX/Example/bin/Debug/net48/Example.exe | tail -n 5 || exit 1
bash scripts/start.sh || { bash scripts/stop.sh; exit 1; }
passed=0; failed=0
for t in tests/ModuleTests tests/WebTests; do
  out=$(dotnet test "$t" -nologo 2>&1); echo "$out" | tail -n 30
  line=$(echo "$out" | grep -E "^(Passed|Failed)! " | tail -n 1)
  if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
  p=$(echo "$line" | sed -E 's/.*Passed: *([0-9]+).*/\1/'); f=$(echo "$line" | sed -E 's/.*Failed: *([0-9]+),.*/\1/')
  passed=$((passed + p)); failed=$((failed + f))
done
bash scripts/stop.sh
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
