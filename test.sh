#!/usr/bin/env bash
# Builds everything and runs the tests on a clean checkout: installs with apt what the machine lacks,
# starts the stand-ins (stubs/start), runs the xunit tests under Mono, then stops what it started.
set -u
cd "$(dirname "$0")"
need=""
for p in mono-complete mariadb-server mono-xsp4 python3-aiosmtpd; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null || exit 1
fi
export MONO_IOMAP=all
bash stubs/start || { bash stubs/stop; exit 1; }
dotnet test tests/StoreTests.vbproj
rc=$?
bash stubs/stop
exit $rc
