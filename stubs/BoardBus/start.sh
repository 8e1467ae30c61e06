#!/bin/sh
# Starts the stand-in for the serial devices (BoardBus.vb): a socat pseudo-terminal pair DIR/COMn (opened by the driver, whose
# working directory is DIR) and DIR/COMn.sim, then BoardBus.exe (built beforehand, path in $BOARDBUS_EXE) on COMn.sim.
# Usage: start.sh DIR COMn ROLE [N:Tpv ...]    e.g. start.sh /tmp/t COM3 bus 10:R 11:A 70:D 80:P
# The simulator replaces this shell (same PID); socat ends with it. Stop it by killing that PID.
set -e
cd "$1"; com=$2; shift 2
rm -f "$com" "$com.sim"
setpriv --pdeathsig TERM socat pty,raw,echo=0,link="$com" pty,raw,echo=0,link="$com.sim" &
while [ ! -e "$com" ] || [ ! -e "$com.sim" ]; do sleep 0.05; done
exec mono "${BOARDBUS_EXE:?set BOARDBUS_EXE to the built BoardBus.exe}" "$com.sim" "$@"
