#!/bin/sh
# Stands in for the serial cable to a fiscal printer: socat joins a raw pseudo-terminal, linked at
# /dev/ttyUSB0 or the name given second, to the printer stand-in started on the articles file given
# first. Programs that open the link need modemlines.so in LD_PRELOAD (see README.md).
here=$(cd "$(dirname "$0")" && pwd)
exec socat pty,rawer,link="${2:-/dev/ttyUSB0}" EXEC:"mono $here/FiscalPrinter/bin/Debug/net48/FiscalPrinter.exe $(readlink -f "$1")"
