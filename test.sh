#!/usr/bin/env bash
# Builds every project (the tests reference all of them) and runs all tests one after another.
set -e
cd "$(dirname "$0")"
dotnet build tests/CYSALIN.Tests.vbproj -nologo -v q -clp:ErrorsOnly
cd bin/Tests
# A fresh home: no settings of earlier runs, and no folder remembered by Mono's file dialog that may
# be gone since (the dialog hangs on one).
export HOME="$(mktemp -d)"
MONO_IOMAP=all xvfb-run -a mono xunit.console.exe CYSALIN.Tests.dll -parallel none -noappdomain
