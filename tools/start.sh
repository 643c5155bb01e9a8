#!/usr/bin/env bash
# Starts the program on the current display, from its build folder.
set -eu
cd "$(dirname "$0")/.."
bash tools/setup.sh
. tools/env.sh
cd src/bin/Debug/net48
exec mono InvoiceMail.exe
