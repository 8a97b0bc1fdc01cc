#!/bin/bash
# Starts PcdProbeList with the stand-ins of stubs/: the PC-DMIS stand-in running as a process named
# PCDLRN, and both stand-ins pointed at copies of stubs/sample in $PCDPROBELIST_DATA (default
# ~/PcdProbeList-sample), so the exports land there and not in the checkout.
set -e
cd "$(dirname "$0")"
bin=src/bin/Debug/net48
[ -f $bin/PcdProbeList.exe ] || dotnet build src
data=${PCDPROBELIST_DATA:-$HOME/PcdProbeList-sample}
mkdir -p "$data"
cp -n stubs/sample/* "$data"/
export PCDLRN_PARTPROGRAM="$data/Housing_OP10.txt" HEXMF_PROBES="$data/HexMFProbes.json" MONO_IOMAP=all
# Mono names a process after its executable file: a copy of the runtime named PCDLRN runs the stand-in.
[ -x $bin/PCDLRN ] || cp "$(command -v mono)" $bin/PCDLRN
(cd $bin && exec ./PCDLRN PCDLRN.exe) &
trap "kill $!" EXIT
sleep 1
cd $bin && mono PcdProbeList.exe
