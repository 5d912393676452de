#!/bin/bash
# Builds both parts and runs every test, under an Xvfb display that xvfb-run starts and stops.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build
xvfb-run -a dotnet test --no-build
