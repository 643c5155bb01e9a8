#!/usr/bin/env bash
# Installs what the program and its tests need from Debian's packages, builds everything and
# starts the local stand-ins. Safe to run again: what is already there is left as it is.
set -eu
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
packages="mono-complete libgdiplus xvfb xauth"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q && apt-get install -y -q $packages
fi
dotnet build InvoiceMail.slnx -v q -nologo

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
# The internet that CheckForInternetConnection asks for, reached through http_proxy.
if ! listening 8080; then
  setsid nohup mono stubs/HttpOk/bin/Debug/net48/HttpOk.exe 8080 >/tmp/invoicemail-httpok.log 2>&1 &
  for _ in $(seq 50); do listening 8080 && break; sleep 0.2; done
fi
