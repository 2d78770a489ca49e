#!/usr/bin/env bash
# Starts the configurator under Mono with the stand-ins it runs on here (see README.md): the update
# server on 127.0.0.1:80 (vendor.example and update.vendor.example pointed there in /etc/hosts) and,
# beside the program, a unit stand-in whose commands are typed here ("help" lists them). Options go
# to the unit: ./start.sh [--model 242|482] [--hardware N] [--revision NNN]; ./start.sh --no-unit
# starts none. The program and the unit stop together.
set -u
cd "$(dirname "$0")"
[ -f src/bin/Debug/net48/SMSBxx2.exe ] && [ -f stubs/Unit/bin/Unit.exe ] || dotnet build SMSBxx2.slnx || exit
export MONO_IOMAP=all
grep -q update.vendor.example /etc/hosts || echo "127.0.0.1 vendor.example update.vendor.example" >> /etc/hosts
python3 -m http.server 80 --bind 127.0.0.1 --directory stubs/update-server >/dev/null 2>&1 & server=$!
exec 3<&0
mono src/bin/Debug/net48/SMSBxx2.exe & app=$!
[ "${1:-}" = --no-unit ] || { mono stubs/Unit/bin/Unit.exe "$@" <&3 & unit=$!; }
trap 'kill $server $app ${unit:-} 2>/dev/null; rm -f "${TMPDIR:-/tmp}/smsb-devices/unit.dev"' EXIT
wait -n $app ${unit:-}
