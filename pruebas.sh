#!/usr/bin/env bash
# Builds the solution and runs all tests (VB and C#) under Mono and Xvfb, against the services of
# servicios.sh with a fresh database.
set -eu
cd "$(dirname "$0")"
dotnet build FacturacionElectronica.slnx
./servicios.sh --nueva
export LANG=es_PY.UTF-8 MONO_IOMAP=all
cd bin
XUNIT="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# One runner per assembly: Mono does not survive a second assembly after the WinForms tests.
# Each runner is bounded, so that a hang ends the run with a failure.
timeout -k 30 600 xvfb-run -a mono --debug "$XUNIT" Pruebas.VB.dll -noshadow
timeout -k 30 600 xvfb-run -a mono --debug "$XUNIT" Pruebas.CS.dll -noshadow

