#!/usr/bin/env bash
# Starts the configurator under Mono with the stand-ins it runs on here (see README.md), and beside
# it a unit stand-in whose commands are typed here ("help" lists them). Options go to the unit:
# ./start.sh [--model 242|482] [--hardware N] [--revision NNN]; ./start.sh --no-unit starts none.
# The program and the unit stop together.
set -u
cd "$(dirname "$0")"
[ -f src/bin/Debug/net48/SMSBxx2.exe ] && [ -f stubs/Unit/bin/Unit.exe ] || dotnet build SMSBxx2.slnx || exit
export MONO_IOMAP=all
[ "${1:-}" = --no-unit ] && exec mono src/bin/Debug/net48/SMSBxx2.exe
exec 3<&0
mono src/bin/Debug/net48/SMSBxx2.exe & app=$!
mono stubs/Unit/bin/Unit.exe "$@" <&3 & unit=$!
trap 'kill $app $unit 2>/dev/null; rm -f "${TMPDIR:-/tmp}/smsb-devices/unit.dev"' EXIT
wait -n
