#!/bin/bash
# Installs what is missing (Debian's mono packages, MariaDB), creates the test databases,
# builds and runs all tests.
set -e
cd "$(dirname "$0")/.."
if [ ! -f /usr/lib/mono/4.5/System.Web.dll ]; then
  apt-get update && apt-get install -y --no-install-recommends mono-devel
fi
bash tools/db.sh --fresh autoprov_test autoprov_test_fallback
dotnet test tests/Tests.vbproj
