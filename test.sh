#!/bin/bash
# Installs what is missing (Debian packages, a CUPS printer "PDF" from cups-pdf), builds everything
# and runs the tests under Xvfb. Run as root on Debian 12 with the dotnet SDK.
set -e
cd "$(dirname "$0")"
packages="mono-runtime libmono-system-windows-forms4.0-cil libmono-system-configuration4.0-cil
  libmono-system-runtime4.0-cil libmono-system-runtime-serialization4.0-cil xvfb xauth cups printer-driver-cups-pdf"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $packages
fi
pgrep -x cupsd >/dev/null || cupsd
lpstat -p PDF >/dev/null 2>&1 || lpadmin -p PDF -v cups-pdf:/ -E -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
lpadmin -d PDF
dotnet build tests/PcdProbeList.Tests
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1600x1200x24" \
  mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" \
  tests/PcdProbeList.Tests/bin/Debug/net48/PcdProbeList.Tests.dll --noresult
