#!/usr/bin/env bash
# Starts the player against the stand-ins: builds it, starts the sites stand-in (stubs/sites) as an
# HTTP proxy on 127.0.0.1, and runs the player under Mono with the stand-in browser engine (stubs/webkit).
# Settings: SITES_PORT (default 8642) and AD_SECONDS, the advert's seconds (default 5).
set -e
cd "$(dirname "$0")/.."
port=${SITES_PORT:-8642}
for project in src stubs/sites stubs/webkit; do dotnet build "$project" -nologo -v q; done
mono stubs/sites/bin/Debug/net48/Sites.exe "$port" "${AD_SECONDS:-5}" &
trap "kill $!" EXIT
until (: < /dev/tcp/127.0.0.1/$port) 2> /dev/null; do sleep 0.2; done
export http_proxy=http://127.0.0.1:$port MONO_BROWSER_ENGINE=webkit MONO_PATH=$PWD/stubs/webkit/bin/Debug/net48
mono src/bin/Debug/net48/fennolio.exe
