#!/bin/bash
# Builds the service, starts it with the stand-ins, runs every test and stops what it started.
cd "$(dirname "$0")/.."
trap 'bash scripts/stop.sh' EXIT
bash scripts/start.sh || exit 1
dotnet test tests/Garvolio.Tests
