#!/bin/bash
# Writes to $1 a copy of Mono's config under which SerialPort opens a pseudo-terminal: Mono sets DTR
# and RTS on open, which a pseudo-terminal refuses, and this makes that call a no-op.
sed '/<dllmap dll="MonoPosixHelper"/i\	<dllmap dll="MonoPosixHelper"><dllentry dll="libc.so.6" name="set_signal" target="abs"/></dllmap>' /etc/mono/config > "$1"
