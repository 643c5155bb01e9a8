#!/usr/bin/env bash
# Builds, starts the stand-ins and runs the tests under a virtual display.
set -eu
cd "$(dirname "$0")/.."
bash tools/setup.sh
. tools/env.sh
cd tests/InvoiceMail.Tests/bin/Debug/net48
set +e
# A window manager activates and minimizes windows, as on a desktop.
timeout 1800 xvfb-run -a -s "-screen 0 1024x768x24" \
  bash -c 'openbox >/dev/null 2>&1 & sleep 1; mono xunit.console.exe InvoiceMail.Tests.dll -noshadow -noappdomain' | tee /tmp/invoicemail-tests.log
rc=${PIPESTATUS[0]}
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' /tmp/invoicemail-tests.log |
  while read -r total errors failed skipped; do
    echo "tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
  done
exit $rc
