#!/usr/bin/env bash
# Builds the solution and runs all tests (VB and C#) under Mono and Xvfb, against the services of
# servicios.sh with a fresh database.
set -eu
cd "$(dirname "$0")"
dotnet build FacturacionElectronica.slnx
./servicios.sh --nueva
export LANG=es_PY.UTF-8 MONO_IOMAP=all
cd bin
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" Pruebas.VB.dll Pruebas.CS.dll -noshadow
