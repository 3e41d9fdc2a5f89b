#!/usr/bin/env bash
# The one command: installs what the machine lacks, starts the test servers, builds everything, runs all tests.
set -eu
cd "$(dirname "$0")"
PKGS="mono-complete libgdiplus xvfb xauth postgresql postgis libsqlite3-mod-spatialite python3-pyftpdlib gcc"
need=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"; done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
bash services.sh start
trap 'bash services.sh stop' EXIT
dotnet build GisSuite.slnx -v q -nologo
unset LC_ALL
export MONO_IOMAP=all LANG=en_GB.UTF-8
export LD_LIBRARY_PATH="$PWD/stubs/spatialite/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
TESTHOME=$(mktemp -d)
export NUGET_PACKAGES="${NUGET_PACKAGES:-$HOME/.nuget/packages}"
HOME="$TESTHOME" DOTNET_CLI_HOME="$HOME" \
  xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test GisSuite.slnx --no-build -nologo -m:1 | tee "$TESTHOME/test.log"
rc=${PIPESTATUS[0]}
sort -u "$TESTHOME/test.log" | awk '/ - Failed: /{gsub(",","");p+=$6;f+=$4} END{printf "%d passed, %d failed\n",p,f}'
exit $rc
