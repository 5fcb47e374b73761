#!/usr/bin/env bash
# Builds, starts the web client on a free port of 127.0.0.1 with a fresh copy of the sample
# store, runs the tests against it, stops it, and prints "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
export MONO_IOMAP=all
dotnet build tests/WebMail.Tests/WebMail.Tests.vbproj -nologo -v q || exit 1

rm -rf src/App_Data/Store
PORT=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1",0)); print(s.getsockname()[1])')
export RUN_DIR=$ROOT/.run/test
PORT=$PORT ./start.sh > /dev/null || exit 1
trap './start.sh stop' EXIT

RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe)
WEBMAIL_STORE=$ROOT/src/App_Data/Store WEBMAIL_URL=http://127.0.0.1:$PORT mono "$RUNNER" tests/WebMail.Tests/bin/Debug/net48/WebMail.Tests.dll \
  -noshadow -parallel none -xml "$RUN_DIR/results.xml"
python3 - "$RUN_DIR/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
runs = ET.parse(sys.argv[1]).getroot().findall("assembly")
total = sum(int(a.get("total")) for a in runs)
failed = sum(int(a.get("failed")) + int(a.get("errors", 0)) for a in runs)
skipped = sum(int(a.get("skipped")) for a in runs)
print(f"{total - failed - skipped} passed, {failed} failed" + (f", {skipped} skipped" if skipped else ""))
sys.exit(1 if failed or total == 0 else 0)
PY
