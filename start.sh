#!/usr/bin/env bash
# Starts the configurator under Mono with the stand-ins it runs on here (see README.md).
set -eu
cd "$(dirname "$0")"
[ -f src/bin/Debug/net48/SMSBxx2.exe ] || dotnet build SMSBxx2.slnx
export MONO_IOMAP=all
exec mono src/bin/Debug/net48/SMSBxx2.exe
