#!/bin/sh
# SOCKS 4/5 proxy stand-in: Debian's dante-server (danted) on 127.0.0.1:PORT without
# authentication, passing connections to 127.0.0.1 only and refusing those to port REFUSED
# (default 9), which gives the proxy's "request rejected" reply.
# (For SOCKS5 with user and password: microsocks -i 127.0.0.1 -p PORT -u USER -P PASSWORD.)
# Usage (as root): sh dante.sh PORT [REFUSED]
set -e
dir=$(mktemp -d)
cat > "$dir/danted.conf" <<CONF
logoutput: stderr
internal: 127.0.0.1 port = $1
external: 127.0.0.1
clientmethod: none
socksmethod: none
user.privileged: root
user.unprivileged: nobody
client pass { from: 127.0.0.0/8 to: 0.0.0.0/0 }
socks block { from: 0.0.0.0/0 to: 0.0.0.0/0 port = ${2:-9} }
socks pass { from: 127.0.0.0/8 to: 127.0.0.0/8 command: connect }
CONF
exec danted -f "$dir/danted.conf" -p "$dir/danted.pid"
