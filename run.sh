#!/usr/bin/env bash
# Usage: bash run.sh test | example
# Builds the library, starts the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433 with
# src/schema.sql and example/sample.sql, then runs the tests or the example under Mono.
set -euo pipefail
cd "$(dirname "$0")"
command -v mono >/dev/null || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete; }
mode=${1:-test}
case "$mode" in
  test) project=tests/PriroDex.Tests.vbproj ;;
  example) project=example/Example.vbproj ;;
  *) echo "usage: bash run.sh test | example" >&2; exit 2 ;;
esac
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
dotnet build "$project" -nologo -v q
log=$(mktemp)
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll src/schema.sql example/sample.sql >"$log" 2>&1 &
server=$!
trap 'kill $server 2>/dev/null; rm -f "$log"' EXIT
until grep -q Listening "$log"; do
  kill -0 $server 2>/dev/null || { cat "$log"; exit 1; }
  sleep 0.2
done
if [ "$mode" = example ]; then
  mono example/bin/Debug/net48/Example.exe
else
  packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
  mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/PriroDex.Tests.dll
fi
