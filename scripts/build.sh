#!/usr/bin/env bash
# Builds the site: jQuery from npm, and src/App.vbproj into site/bin.
set -euo pipefail
source "$(dirname "$0")/env.sh"
(cd "$ROOT/site" && npm install --no-audit --no-fund --silent)
dotnet build "$ROOT/src/App.vbproj" -nologo -v quiet -clp:ErrorsOnly
