#!/bin/bash
# Builds both parts and runs every test. It serves the GoogleBox pages (002_GoogleBoxVB/serve, with the
# test pages at /tests/) and runs the tests under an Xvfb display that xvfb-run starts; it stops both after.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build
trap 'bash 002_GoogleBoxVB/serve stop' EXIT
bash 002_GoogleBoxVB/serve "/tests/:$PWD/002_GoogleBoxVB/tests/pages/"
xvfb-run -a dotnet test --no-build
