#!/bin/bash
# Sets up the database (setup.sh), then builds and runs the tests under Mono, with a HOME of their
# own so that no one's Config is overwritten; NuGet's package cache stays where it was.
set -e
cd "$(dirname "$0")"
bash setup.sh
export NUGET_PACKAGES="${NUGET_PACKAGES:-$HOME/.nuget/packages}"
export HOME="$(mktemp -d)"
export MONO_IOMAP=all
export DB_CONNECTION="Host=localhost;Username=imageuser;Password=imagepass;Database=imagedb"
dotnet test tests/DLLImageTests.vbproj
