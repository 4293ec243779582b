#!/bin/bash
# Plugs in the DI-2008 stand-in (stubs/Di2008StandIn), starts the program from its own folder, and
# unplugs the stand-in when the program closes.
set -e
cd "$(dirname "$0")"
dotnet build -v q --nologo src
dotnet build -v q --nologo stubs/Di2008StandIn
app=src/bin/Debug/net48
./mono-config.sh "$app/mono.config"
# The stand-in unplugs when its standard input, fd 3 here, is closed.
exec 3> >(exec mono stubs/Di2008StandIn/bin/Debug/net48/Di2008StandIn.exe "$app")
standin=$!
(cd "$app" && MONO_CONFIG=mono.config mono Di808Calibration.exe)
exec 3>&-
wait $standin
