#!/bin/bash
# Stand-in for the receipt printer on COM2. Mono opens SerialPort("COM2") as the file COM2 in the process's working
# folder, so a socat pseudo-terminal is linked as COM2 in each folder given; what is printed is appended, as sent
# (code page 850), to $STUBS_RUN/impresora.txt.
set -e
F="${STUBS_RUN:-/tmp/comprobarreservas-run}/impresora.txt"
# A pseudo-terminal has no modem lines, so Debian's Mono fails setting DTR and RTS ("Inappropriate ioctl for device").
# The user's Mono config, read after /etc/mono/config, maps that one MonoPosixHelper call, set_signal, to getpid.
mkdir -p ~/.mono
grep -qs set_signal ~/.mono/config || cat > ~/.mono/config <<'XML'
<configuration>
  <dllmap dll="MonoPosixHelper" os="!windows">
    <dllentry dll="libMonoPosixHelper.so" name="set_signal" target="getpid"/>
  </dllmap>
</configuration>
XML
for d in "$@"; do
  mkdir -p "$d"
  [ -e "$d/COM2" ] && continue
  setsid socat -u pty,raw,echo=0,link="$d/COM2",ignoreeof open:"$F",creat,append </dev/null >/dev/null 2>&1 &
  for _ in $(seq 50); do [ -e "$d/COM2" ] && break; sleep 0.1; done
done
